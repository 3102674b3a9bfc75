using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
#if WEBASSEMBLY
using Svg;
#else
using System.Drawing;
#endif


namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private bool TryFixMissingFacesFastSingleLoop(Shell shell)
        {
            Edge[] openEdges = shell.OpenEdgesExceptPoles;
            if (openEdges == null || openEdges.Length < 3 || openEdges.Length > 12)
            {
                return false;
            }

            IxviToTraceUnion("TryFixMissingFacesFastSingleLoop openEdges=" + openEdges.Length.ToString());
            HashSet<Face> faces = new HashSet<Face>();
            if (shell1 != null)
            {
                foreach (Face face in shell1.Faces)
                {
                    if (face != null && face.Surface != null && face.Area != null)
                    {
                        faces.Add(face);
                    }
                }
            }
            if (shell2 != null)
            {
                foreach (Face face in shell2.Faces)
                {
                    if (face != null && face.Surface != null && face.Area != null)
                    {
                        faces.Add(face);
                    }
                }
            }

            foreach (Face face in faces)
            {
                List<Curve2D.ICurve2D> segments = new List<Curve2D.ICurve2D>();
                Dictionary<Curve2D.ICurve2D, Edge> usedEdges = new Dictionary<Curve2D.ICurve2D, Edge>();
                bool ok = true;
                int fitCount = 0;
                foreach (Edge edge in openEdges)
                {
                    double fitTolerance = IxviToMissingFaceFitTolerance(face);
                    if (!IxviToOpenEdgeFitsFace(edge, face, fitTolerance))
                    {
                        ok = false;
                        break;
                    }
                    fitCount++;
                    Curve2D.ICurve2D curve2d = face.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                    if (curve2d == null)
                    {
                        ok = false;
                        break;
                    }
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, curve2d);
                    curve2d.UserData.Add("usedEdge", edge);
                    segments.Add(curve2d);
                    usedEdges[curve2d] = edge;
                }

                if (fitCount >= Math.Min(3, openEdges.Length))
                {
                    IxviToTraceUnion("TryFixMissingFacesFastSingleLoop candidate " + IxviToFaceBrief(face) + " fit=" + fitCount.ToString() + " all=" + ok.ToString());
                }
                if (!ok)
                {
                    continue;
                }

                Shapes.CompoundShape cs = Shapes.CompoundShape.CreateFromList(segments.ToArray(), Precision.eps);
                IxviToTraceUnion("TryFixMissingFacesFastSingleLoop compound " + IxviToFaceBrief(face) + " cs=" + (cs != null ? cs.SimpleShapes.Length.ToString() : "null"));
                if (cs == null || cs.SimpleShapes.Length != 1)
                {
                    Face orderedFace = openEdges.Length <= 4
                        ? IxviToTryMakeFaceFromOrderedOpenEdges(
                            face,
                            openEdges,
                            false)
                        : null;
                    if (orderedFace == null || IxviToRejectCoincidentOppositePatch(orderedFace))
                    {
                        continue;
                    }
                    shell.AddIntegratedFace(orderedFace, true);
                    try
                    {
                        shell.TryConnectOpenEdges();
                    }
                    catch
                    {
                    }
                    if (shell.OpenEdgesExceptPoles.Length != 0)
                    {
                        double connectionTolerance = Math.Max(Math.Max(precision * 100, face.GetExtent(0.0).Size * 5e-06), 1e-05);
                        TryConnectOpenEdgePairsWithTolerance(shell, connectionTolerance, true, null, false, true, false);
                    }
                    int openAfter = shell.OpenEdgesExceptPoles.Length;
                    IxviToTraceUnion("TryFixMissingFacesFastSingleLoop added ordered face " + IxviToFaceBrief(face) + " openAfter=" + openAfter.ToString());
                    return openAfter == 0;
                }

                List<Edge[]> bounds = new List<Edge[]>();
                List<Edge> outerEdges = new List<Edge>();
                bool mapped = true;
                foreach (Curve2D.ICurve2D segment in cs.SimpleShapes[0].Segments)
                {
                    if (!segment.UserData.Contains("usedEdge"))
                    {
                        mapped = false;
                        break;
                    }
                    Edge edge = segment.UserData.GetData("usedEdge") as Edge;
                    if (edge != null)
                    {
                        outerEdges.Add(edge);
                    }
                    segment.UserData.Remove("usedEdge");
                }
                if (mapped && outerEdges.Count == openEdges.Length)
                {
                    bounds.Add(outerEdges.ToArray());
                    for (int h = 0; h < cs.SimpleShapes[0].NumHoles; ++h)
                    {
                        List<Edge> holeEdges = new List<Edge>();
                        foreach (Curve2D.ICurve2D segment in cs.SimpleShapes[0].Hole(h).Segments)
                        {
                            if (!segment.UserData.Contains("usedEdge"))
                            {
                                mapped = false;
                                break;
                            }
                            Edge edge = segment.UserData.GetData("usedEdge") as Edge;
                            if (edge != null)
                            {
                                holeEdges.Add(edge);
                            }
                            segment.UserData.Remove("usedEdge");
                        }
                        if (!mapped)
                        {
                            break;
                        }
                        bounds.Add(holeEdges.ToArray());
                    }
                    if (mapped)
                    {
                        Face fixedFace = TryMakeFaceFromExistingOpenEdges(face, bounds);
                        if (fixedFace == null && bounds.Count == 1)
                        {
                            fixedFace = IxviToTryMakeFaceFromOrderedOpenEdges(
                                face,
                                bounds[0],
                                false);
                        }
                        if (fixedFace != null && !IxviToRejectCoincidentOppositePatch(fixedFace))
                        {
                            shell.AddIntegratedFace(fixedFace, true);
                            int openAfter = shell.OpenEdgesExceptPoles.Length;
                            IxviToTraceUnion("TryFixMissingFacesFastSingleLoop added face openAfter=" + openAfter.ToString());
                            return openAfter == 0;
                        }
                    }
                }
            }
            return false;
        }

        private bool IxviToShouldSkipSlowMissingFaceFix(Shell shell)
        {
            if (shell == null)
            {
                return false;
            }
            Face[] faces = shell.Faces;
            if (faces == null || faces.Length == 0)
            {
                return false;
            }
            Edge[] openEdges = shell.OpenEdgesExceptPoles;
            if (openEdges != null && openEdges.Length <= 16)
            {
                return false;
            }
            foreach (Face face in faces)
            {
                if (face != null && face.Surface is GeneralSweptCurve)
                {
                    return true;
                }
            }
            return false;
        }

        private bool IxviToTryAlignPcurveToOpenEdge(
            GeoObject.ISurface surface,
            Curve2D.ICurve2D curve2d,
            Edge targetEdge,
            bool targetForward)
        {
            if (surface == null || curve2d == null || targetEdge == null || targetEdge.Curve3D == null)
            {
                return false;
            }
            try
            {
                GeoPoint targetStart = targetForward ? targetEdge.Curve3D.StartPoint : targetEdge.Curve3D.EndPoint;
                GeoPoint targetEnd = targetForward ? targetEdge.Curve3D.EndPoint : targetEdge.Curve3D.StartPoint;
                GeoPoint pcurveStart = surface.PointAt(curve2d.StartPoint);
                GeoPoint pcurveEnd = surface.PointAt(curve2d.EndPoint);
                double directError = Math.Max(pcurveStart | targetStart, pcurveEnd | targetEnd);
                double reverseError = Math.Max(pcurveStart | targetEnd, pcurveEnd | targetStart);
                double edgeScale = Math.Max(1.0, Math.Abs(targetEdge.Curve3D.Length));
                double tolerance = Math.Max(
                    Math.Max(Precision.eps * 20.0, edgeScale * 1e-07),
                    precision * 250.0);
                if (reverseError < directError)
                {
                    curve2d.Reverse();
                    directError = reverseError;
                }
                bool ok = directError <= tolerance;
                if (!ok)
                {
                    IxviToTraceBRepRepair(
                        "IxviToTryAlignPcurveToOpenEdge rejected" +
                        " curve=" + curve2d.GetType().Name +
                        " edge=" + targetEdge.Curve3D.GetType().Name +
                        " error=" + directError.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        " tolerance=" + tolerance.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                }
                return ok;
            }
            catch
            {
                return false;
            }
        }

        private static bool IxviToFaceContainsUvForSectionClip(Face face, GeoPoint2D uv)
        {
            if (face == null || face.Area == null || !uv.IsValid)
            {
                return false;
            }
            try
            {
                SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref uv);
                double tolerance = Math.Max(face.Domain.Size * 1e-08, Precision.eps * 100.0);
                return !(face.Area.GetPosition(uv, tolerance) == Border.Position.Outside);
            }
            catch
            {
                return false;
            }
        }

        private static bool IxviToSectionSegmentStaysInsideBoundedFace(
            Face face,
            Curve2D.ICurve2D curve2d,
            double startParameter,
            double endParameter,
            out double outsideFraction)
        {
            outsideFraction = double.NaN;
            if (face == null || face.Area == null || curve2d == null)
            {
                return false;
            }
            double tolerance = Math.Max(face.Domain.Size * 1e-06, Precision.eps * 250.0);
            const int samples = 16;
            for (int i = 1; i < samples; i++)
            {
                double fraction = i / (double)samples;
                double parameter = startParameter + fraction * (endParameter - startParameter);
                try
                {
                    GeoPoint2D uv = curve2d.PointAt(parameter);
                    if (!uv.IsValid)
                    {
                        outsideFraction = fraction;
                        return false;
                    }
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref uv);
                    if (face.Area.GetPosition(uv, tolerance) == Border.Position.Outside)
                    {
                        outsideFraction = fraction;
                        return false;
                    }
                }
                catch
                {
                    outsideFraction = fraction;
                    return false;
                }
            }
            return true;
        }

        private bool IxviToTryReuseFacePcurve(
            Face sourceFace,
            GeoObject.ISurface surface,
            Edge targetEdge,
            bool targetForward,
            out Curve2D.ICurve2D curve2d)
        {
            curve2d = null;
            if (sourceFace == null || surface == null || targetEdge?.Curve3D == null)
            {
                return false;
            }
            if (targetEdge.Curve3D is GeoObject.SurfaceCurve modelSurfaceCurve
                && modelSurfaceCurve.TryGetPCurveOnSurface(surface, sourceFace.Domain, out Curve2D.ICurve2D stablePcurve))
            {
                if (!targetForward)
                {
                    stablePcurve.Reverse();
                }
                SurfaceHelper.AdjustPeriodic(surface, sourceFace.Domain, stablePcurve);
                double stableError = 0.0;
                const int stableSamples = 64;
                for (int stableSample = 0; stableSample <= stableSamples; ++stableSample)
                {
                    double parameter = stableSample / (double)stableSamples;
                    GeoPoint pcurvePoint = surface.PointAt(stablePcurve.PointAt(parameter));
                    GeoPoint edgePoint = targetEdge.Curve3D.PointAt(
                        targetForward ? parameter : 1.0 - parameter);
                    double distance = pcurvePoint | edgePoint;
                    if (!double.IsFinite(distance))
                    {
                        stableError = double.PositiveInfinity;
                        break;
                    }
                    stableError = Math.Max(stableError, distance);
                }
                if (stableError <= Precision.eps)
                {
                    curve2d = stablePcurve;
                    return true;
                }
            }
            Edge[] faceEdges = null;
            try
            {
                faceEdges = sourceFace.AllEdges;
            }
            catch
            {
                return false;
            }
            if (faceEdges == null)
            {
                return false;
            }
            for (int i = 0; i < faceEdges.Length; i++)
            {
                Edge sourceEdge = faceEdges[i];
                if (sourceEdge?.Curve3D == null)
                {
                    continue;
                }
                if (!ReferenceEquals(sourceEdge, targetEdge) &&
                    !IxviToFilletSectionEdgesMatch(sourceEdge, targetEdge, out double ignoredDistance))
                {
                    continue;
                }
                Curve2D.ICurve2D sourcePcurve;
                try
                {
                    sourcePcurve = sourceEdge.Curve2D(sourceFace);
                }
                catch
                {
                    continue;
                }
                if (sourcePcurve == null || sourcePcurve is ProjectedCurve)
                {
                    continue;
                }
                Curve2D.ICurve2D candidate = sourcePcurve.Clone();
                try
                {
                    SurfaceHelper.AdjustPeriodic(surface, sourceFace.Domain, candidate);
                }
                catch
                {
                    continue;
                }
                if (IxviToTryAlignPcurveToOpenEdge(surface, candidate, targetEdge, targetForward))
                {
                    curve2d = candidate;
                    return true;
                }
            }
            return false;
        }

        private Face IxviToTryMakeFaceFromOrderedOpenEdges(
            Face sourceFace,
            Edge[] openEdges,
            bool allowProjectedPcurves = false)
        {
            if (sourceFace == null || sourceFace.Surface == null || openEdges == null || openEdges.Length < 2)
            {
                return null;
            }
            Face fixedFace = null;
            try
            {
                if (!IxviToTryOrderOpenEdgeLoop(openEdges, out Edge[] orderedEdges, out bool[] orderedForward))
                {
                    IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: loop ordering failed");
                    return null;
                }
                Face orientationReference = orderedEdges[0].PrimaryFace ?? orderedEdges[0].SecondaryFace;
                if (orientationReference == null)
                {
                    return null;
                }
                if (orderedForward[0] == orderedEdges[0].Forward(orientationReference))
                {
                    Array.Reverse(orderedEdges);
                    Array.Reverse(orderedForward);
                    for (int i = 0; i < orderedForward.Length; ++i)
                    {
                        orderedForward[i] = !orderedForward[i];
                    }
                }
                for (int i = 0; i < orderedEdges.Length; ++i)
                {
                    Edge edge = orderedEdges[i];
                    Face adjacentFace = edge.PrimaryFace ?? edge.SecondaryFace;
                    if (adjacentFace == null ||
                        (edge.PrimaryFace != null && edge.SecondaryFace != null) ||
                        orderedForward[i] == edge.Forward(adjacentFace))
                    {
                        IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: inconsistent adjacent face orientation");
                        return null;
                    }
                }
                GeoObject.ISurface cloneSurface = sourceFace.Surface.Clone();
                fixedFace = Face.Construct();
                Curve2D.ICurve2D[] pcurves = new Curve2D.ICurve2D[orderedEdges.Length];
                for (int edgeIndex = 0; edgeIndex < orderedEdges.Length; ++edgeIndex)
                {
                    Edge edge = orderedEdges[edgeIndex];
                    if (edge == null || edge.Curve3D == null)
                    {
                        IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: missing 3d edge");
                        return null;
                    }
                    Curve2D.ICurve2D curve2d;
                    if (!IxviToTryReuseFacePcurve(
                            sourceFace,
                            cloneSurface,
                            edge,
                            orderedForward[edgeIndex],
                            out curve2d))
                    {
                        curve2d = cloneSurface.GetProjectedCurve(edge.Curve3D, Precision.eps);
                        if (curve2d == null ||
                            (!allowProjectedPcurves && curve2d is ProjectedCurve))
                        {
                            IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: unusable projected pcurve edge=" +
                                edge.Curve3D.GetType().Name + " pcurve=" + (curve2d == null ? "null" : curve2d.GetType().Name));
                            return null;
                        }
                        SurfaceHelper.AdjustPeriodic(cloneSurface, sourceFace.Domain, curve2d);
                        if (!orderedForward[edgeIndex])
                        {
                            curve2d.Reverse();
                        }
                        if (!IxviToTryAlignPcurveToOpenEdge(cloneSurface, curve2d, edge, orderedForward[edgeIndex]))
                        {
                            IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: pcurve endpoint alignment failed");
                            return null;
                        }
                    }
                    pcurves[edgeIndex] = curve2d;
                }
                if (cloneSurface.IsUPeriodic || cloneSurface.IsVPeriodic)
                {
                    for (int edgeIndex = 1; edgeIndex < pcurves.Length; ++edgeIndex)
                    {
                        SurfaceHelper.AdjustPeriodicStartPoint(cloneSurface, pcurves[edgeIndex - 1].EndPoint, pcurves[edgeIndex]);
                    }
                    double loopTolerance = Math.Max(1.0, sourceFace.Domain.Size) * 1e-08;
                    for (int edgeIndex = 0; edgeIndex < pcurves.Length; ++edgeIndex)
                    {
                        if ((pcurves[edgeIndex].EndPoint | pcurves[(edgeIndex + 1) % pcurves.Length].StartPoint) > loopTolerance)
                        {
                            IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: periodic wire needs a continuous closed UV chart");
                            return null;
                        }
                    }
                }
                if (Border.SignedArea(pcurves) < 0)
                {
                    GeoObject.ISurface reversed = cloneSurface.Clone();
                    ModOp2D reverseModOp = reversed.ReverseOrientation();
                    for (int edgeIndex = 0; edgeIndex < pcurves.Length; ++edgeIndex)
                    {
                        ProjectedCurve projected = pcurves[edgeIndex] as ProjectedCurve;
                        if (projected != null)
                        {
                            pcurves[edgeIndex] = projected.OnReparameterizedSurface(reversed, reverseModOp);
                        }
                        else
                        {
                            pcurves[edgeIndex] = pcurves[edgeIndex].Clone().GetModified(reverseModOp);
                        }
                        if (pcurves[edgeIndex] is InterpolatedDualSurfaceCurve.ProjectedCurve reparameterized)
                        {
                            reparameterized.IxviToTryRebindActiveSurface(reversed);
                        }
                    }
                    cloneSurface = reversed;
                }
                for (int edgeIndex = 0; edgeIndex < orderedEdges.Length; ++edgeIndex)
                {
                    Edge edge = orderedEdges[edgeIndex];
                    Curve2D.ICurve2D curve2d = pcurves[edgeIndex];
                    if (edge.PrimaryFace == null)
                    {
                        edge.SetPrimary(fixedFace, curve2d, orderedForward[edgeIndex]);
                    }
                    else if (edge.SecondaryFace == null)
                    {
                        edge.SetSecondary(fixedFace, curve2d, orderedForward[edgeIndex]);
                    }
                    else if (!ReferenceEquals(edge.PrimaryFace, fixedFace) &&
                        !ReferenceEquals(edge.SecondaryFace, fixedFace))
                    {
                        IxviToTraceBRepRepair("IxviToTryMakeFaceFromOrderedOpenEdges rejected: edge already has two faces");
                        throw new InvalidOperationException(
                            "Open repair edge acquired two faces during construction.");
                    }
                }
                fixedFace.Set(cloneSurface, orderedEdges, null, false, true);
                _ = fixedFace.Area;
                fixedFace.CopyAttributes(sourceFace);
                return fixedFace;
            }
            catch (Exception ex)
            {
                if (fixedFace != null)
                {
                    foreach (Edge edge in openEdges)
                    {
                        if (ReferenceEquals(edge?.PrimaryFace, fixedFace) || ReferenceEquals(edge?.SecondaryFace, fixedFace))
                        {
                            edge.RemoveFace(fixedFace);
                        }
                    }
                }
                IxviToTraceUnion("IxviToTryMakeFaceFromOrderedOpenEdges failed " + ex.GetType().Name + ":" + ex.Message);
                return null;
            }
        }

        private bool IxviToTryOrderOpenEdgeLoop(Edge[] edges, out Edge[] ordered, out bool[] forward)
        {
            ordered = null;
            forward = null;
            if (edges == null || edges.Length < 2)
            {
                return false;
            }
            for (int direction = 0; direction < 2; ++direction)
            {
                for (int initialForward = 0; initialForward < 2; ++initialForward)
                {
                    List<Edge> remaining = new List<Edge>(edges);
                    List<Edge> loop = new List<Edge>();
                    List<bool> loopForward = new List<bool>();
                    Edge first = remaining[0];
                    if (first == null || first.Vertex1 == null || first.Vertex2 == null)
                    {
                        return false;
                    }
                    bool firstForward = initialForward == 0;
                    Vertex start = firstForward ? first.Vertex1 : first.Vertex2;
                    Vertex current = firstForward ? first.Vertex2 : first.Vertex1;
                    loop.Add(first);
                    loopForward.Add(firstForward);
                    remaining.RemoveAt(0);
                    bool failed = false;
                    while (remaining.Count > 0)
                    {
                        int selected = -1;
                        bool selectedForward = true;
                        for (int i = 0; i < remaining.Count; ++i)
                        {
                            Edge candidate = remaining[i];
                            if (candidate == null || candidate.Vertex1 == null || candidate.Vertex2 == null)
                            {
                                continue;
                            }
                            if (direction == 0 ? candidate.Vertex1 == current : IxviToSameLoopVertex(candidate.Vertex1, current))
                            {
                                selected = i;
                                selectedForward = true;
                                break;
                            }
                            if (direction == 0 ? candidate.Vertex2 == current : IxviToSameLoopVertex(candidate.Vertex2, current))
                            {
                                selected = i;
                                selectedForward = false;
                                break;
                            }
                        }
                        if (selected < 0)
                        {
                            failed = true;
                            break;
                        }
                        Edge edge = remaining[selected];
                        remaining.RemoveAt(selected);
                        loop.Add(edge);
                        loopForward.Add(selectedForward);
                        current = selectedForward ? edge.Vertex2 : edge.Vertex1;
                    }
                    if (!failed &&
                        (direction == 0 ? current == start : IxviToSameLoopVertex(current, start)))
                    {
                        ordered = loop.ToArray();
                        forward = loopForward.ToArray();
                        return true;
                    }
                }
            }
            return false;
        }

        private bool IxviToSameLoopVertex(Vertex first, Vertex second)
        {
            if (first == null || second == null)
            {
                return false;
            }
            if (ReferenceEquals(first, second))
            {
                return true;
            }
            return (first.Position | second.Position) <= Math.Max(precision * 100.0, Precision.eps * 1000.0);
        }

        private Face TryMakeFaceFromExistingOpenEdges(Face sourceFace, List<Edge[]> faceBounds)
        {
            if (sourceFace == null || sourceFace.Surface == null || faceBounds == null || faceBounds.Count == 0)
            {
                return null;
            }
            if (faceBounds.Count == 1)
            {
                return IxviToTryMakeFaceFromOrderedOpenEdges(sourceFace, faceBounds[0], true);
            }
            Face fixedFace = null;
            List<Edge> touchedEdges = new List<Edge>();
            try
            {
                GeoObject.ISurface cloneSurface = sourceFace.Surface.Clone();
                fixedFace = Face.Construct();
                Edge[][] orderedBounds = new Edge[faceBounds.Count][];
                bool[][] orderedForwardByBound = new bool[orderedBounds.Length][];
                Curve2D.ICurve2D[][] pcurvesByBound = new Curve2D.ICurve2D[orderedBounds.Length][];
                for (int boundIndex = 0; boundIndex < orderedBounds.Length; ++boundIndex)
                {
                    if (!IxviToTryOrderOpenEdgeLoop(faceBounds[boundIndex], out Edge[] edges, out bool[] forward))
                    {
                        return null;
                    }
                    Face orientationReference = edges[0].PrimaryFace ?? edges[0].SecondaryFace;
                    if (orientationReference == null)
                    {
                        return null;
                    }
                    if (forward[0] == edges[0].Forward(orientationReference))
                    {
                        Array.Reverse(edges);
                        Array.Reverse(forward);
                        for (int i = 0; i < forward.Length; ++i)
                        {
                            forward[i] = !forward[i];
                        }
                    }
                    orderedBounds[boundIndex] = edges;
                    orderedForwardByBound[boundIndex] = forward;
                    pcurvesByBound[boundIndex] = new Curve2D.ICurve2D[edges.Length];
                    for (int i = 0; i < edges.Length; ++i)
                    {
                        Edge edge = edges[i];
                        Face adjacentFace = edge.PrimaryFace ?? edge.SecondaryFace;
                        if (adjacentFace == null ||
                            (edge.PrimaryFace != null && edge.SecondaryFace != null) ||
                            forward[i] == edge.Forward(adjacentFace))
                        {
                            return null;
                        }
                        Curve2D.ICurve2D curve2d;
                        if (!IxviToTryReuseFacePcurve(
                                sourceFace,
                                cloneSurface,
                                edge,
                                forward[i],
                                out curve2d))
                        {
                            curve2d = cloneSurface.GetProjectedCurve(edge.Curve3D, Precision.eps);
                            if (curve2d == null)
                            {
                                return null;
                            }
                            SurfaceHelper.AdjustPeriodic(cloneSurface, sourceFace.Domain, curve2d);
                            if (!forward[i])
                            {
                                curve2d.Reverse();
                            }
                            if (!IxviToTryAlignPcurveToOpenEdge(cloneSurface, curve2d, edge, forward[i]))
                            {
                                return null;
                            }
                        }
                        pcurvesByBound[boundIndex][i] = curve2d;
                    }
                }
                if (Border.SignedArea(pcurvesByBound[0]) < 0.0)
                {
                    GeoObject.ISurface reversed = cloneSurface.Clone();
                    ModOp2D reverseModOp = reversed.ReverseOrientation();
                    for (int boundIndex = 0; boundIndex < orderedBounds.Length; ++boundIndex)
                    {
                        for (int edgeIndex = 0; edgeIndex < orderedBounds[boundIndex].Length; ++edgeIndex)
                        {
                            ProjectedCurve projected = pcurvesByBound[boundIndex][edgeIndex] as ProjectedCurve;
                            if (projected != null)
                            {
                                pcurvesByBound[boundIndex][edgeIndex] = projected.OnReparameterizedSurface(reversed, reverseModOp);
                            }
                            else
                            {
                                pcurvesByBound[boundIndex][edgeIndex] = pcurvesByBound[boundIndex][edgeIndex].Clone().GetModified(reverseModOp);
                            }
                        }
                    }
                    cloneSurface = reversed;
                }
                for (int boundIndex = 1; boundIndex < orderedBounds.Length; ++boundIndex)
                {
                    if (Border.SignedArea(pcurvesByBound[boundIndex]) >= 0.0)
                    {
                        return null;
                    }
                }
                for (int boundIndex = 0; boundIndex < orderedBounds.Length; ++boundIndex)
                {
                    for (int edgeIndex = 0; edgeIndex < orderedBounds[boundIndex].Length; ++edgeIndex)
                    {
                        Edge edge = orderedBounds[boundIndex][edgeIndex];
                        if (edge.PrimaryFace == null)
                        {
                            edge.SetPrimary(fixedFace, pcurvesByBound[boundIndex][edgeIndex], orderedForwardByBound[boundIndex][edgeIndex]);
                        }
                        else
                        {
                            edge.SetSecondary(fixedFace, pcurvesByBound[boundIndex][edgeIndex], orderedForwardByBound[boundIndex][edgeIndex]);
                        }
                        touchedEdges.Add(edge);
                    }
                }
                fixedFace.Set(cloneSurface, orderedBounds[0], orderedBounds.Skip(1).ToArray(), false, true);
                _ = fixedFace.Area;
                fixedFace.CopyAttributes(sourceFace);
                return fixedFace;
            }
            catch (Exception ex)
            {
                foreach (Edge edge in touchedEdges)
                {
                    edge.RemoveFace(fixedFace);
                }
                IxviToTraceUnion("TryMakeFaceFromExistingOpenEdges failed " + ex.GetType().Name + ":" + ex.Message);
                return null;
            }
        }

        private bool IxviToOpenEdgeFitsFace(Edge edge, Face face)
        {
            return IxviToOpenEdgeFitsFace(edge, face, Precision.eps * 30.0);
        }

        private bool IxviToOpenEdgeFitsFace(Edge edge, Face face, double tolerance)
        {
            if (edge == null || edge.Curve3D == null || face == null || face.Surface == null)
            {
                return false;
            }
            try
            {
                double maxDistance = IxviToOpenEdgeFaceDistance(edge, face);
                if (maxDistance > tolerance)
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        private double IxviToOpenEdgeFaceDistance(Edge edge, Face face)
        {
            if (edge == null || edge.Curve3D == null || face == null || face.Surface == null)
            {
                return double.MaxValue;
            }
            try
            {
                double d0 = Math.Abs(face.Surface.GetDistance(edge.Vertex1.Position));
                double d1 = Math.Abs(face.Surface.GetDistance(edge.Vertex2.Position));
                double dm = Math.Abs(face.Surface.GetDistance(edge.Curve3D.PointAt(0.5)));
                return Math.Max(d0, Math.Max(d1, dm));
            }
            catch
            {
                return double.MaxValue;
            }
        }

        private double IxviToMissingFaceFitTolerance(Face face)
        {
            double tol = Math.Max(Precision.eps * 1000.0, precision * 100.0);
            if (face == null)
            {
                return tol;
            }
            double scale = 1.0;
            try
            {
                BoundingCube ext = face.GetExtent(0.0);
                if (!ext.IsEmpty && ext.Size > 0.0)
                {
                    scale = ext.Size;
                }
            }
            catch
            {
                scale = 1.0;
            }
            double faceScaleTol = scale * 1e-06;
            if (face.Surface is GeneralSweptCurve || face.Surface is ICylinder)
            {
                faceScaleTol = scale * 1e-04;
            }
            return Math.Max(tol, faceScaleTol);
        }

        private void IxviToTraceMissingFaceLoopFits(List<Edge[]> loops, HashSet<Face> faces)
        {
            if (loops == null || faces == null)
            {
                return;
            }
            for (int li = 0; li < loops.Count; ++li)
            {
                Edge[] loop = loops[li];
                if (loop == null || loop.Length == 0)
                {
                    continue;
                }
                Face bestFace = null;
                int bestFit = -1;
                double bestMaxDistance = double.MaxValue;
                double bestTol = 0.0;
                foreach (Face face in faces)
                {
                    if (face == null || face.Surface == null)
                    {
                        continue;
                    }
                    double fitTolerance = IxviToMissingFaceFitTolerance(face);
                    int fit = 0;
                    double maxDistance = 0.0;
                    for (int ei = 0; ei < loop.Length; ++ei)
                    {
                        double dist = IxviToOpenEdgeFaceDistance(loop[ei], face);
                        if (dist <= fitTolerance)
                        {
                            ++fit;
                        }
                        if (dist > maxDistance)
                        {
                            maxDistance = dist;
                        }
                    }

                    if (IxviToTraceBRepOperationEnabled && (fit > 0 || face.Surface is GeneralSweptCurve || face.Surface is ICylinder))
                    {
                        IxviToTraceBRepRepair(
                            "TryFixMissingFacesFastByLoops loopFitCandidate" +
                            " loop=" + li.ToString() +
                            " face=" + IxviToFaceBrief(face) +
                            " fit=" + fit.ToString() + "/" + loop.Length.ToString() +
                            " maxDist=" + maxDistance.ToString("R", CultureInfo.InvariantCulture) +
                            " tol=" + fitTolerance.ToString("R", CultureInfo.InvariantCulture));
                    }
                    if (fit > bestFit || (fit == bestFit && maxDistance < bestMaxDistance))
                    {
                        bestFace = face;
                        bestFit = fit;
                        bestMaxDistance = maxDistance;
                        bestTol = fitTolerance;
                    }
                }
                IxviToTraceBRepRepair(
                    "TryFixMissingFacesFastByLoops loopFit" +
                    " loop=" + li.ToString() +
                    " edges=" + loop.Length.ToString() +
                    " best=" + (bestFace == null ? "null" : IxviToFaceBrief(bestFace)) +
                    " fit=" + bestFit.ToString() + "/" + loop.Length.ToString() +
                    " maxDist=" + bestMaxDistance.ToString("R", CultureInfo.InvariantCulture) +
                    " tol=" + bestTol.ToString("R", CultureInfo.InvariantCulture));
                for (int ei = 0; ei < loop.Length && ei < 12; ++ei)
                {
                    IxviToTraceBRepRepair(
                        "TryFixMissingFacesFastByLoops loop=" + li.ToString() +
                        " edge[" + ei.ToString() + "] " + IxviToDescribeBRepEdge(loop[ei], loop[ei]?.PrimaryFace));
                }
            }
        }


        private RalveLin.GeoObject.Shell[] ClippedParts(Wintellect.PowerCollections.Set<RalveLin.GeoObject.Face> trimmedFaces)
        {
            List<Face> shellFaces = new List<Face>();
            foreach (Face f in trimmedFaces)
            {
                if (f.UserData.Contains(IxviToBRepPartKey))
                {
                    int hash0 = (int)f.UserData.GetData(IxviToBRepPartKey);
                    if (hash0 == shell1.GetHashCode())
                    {
                        f.UserData.Remove(IxviToBRepPartKey);
                        shellFaces.Add(f);
                    }
                }
            }
            List<RalveLin.GeoObject.Shell> res = new List<RalveLin.GeoObject.Shell>();
            for (int i = 0; i < shellFaces.Count; ++i)
            {
                RalveLin.GeoObject.Shell shell = RalveLin.GeoObject.Shell.MakeShell(new RalveLin.GeoObject.Face[] { shellFaces[i] }, false);
                res.Add(shell);
            }
            return res.ToArray();
        }
    }
}
