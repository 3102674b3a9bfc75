/*
 * Repairs shared edges of a shell whose 3D curve does not fit its two vertices closely, by finding
 * for each such edge a replacement curve with matching pcurves, then rewriting those edges and
 * rebuilding the boundaries of the faces they touch. The method first derives a tolerance from the
 * model size, then walks every edge and tries, in a fixed order, to keep it, restore a Coons
 * boundary, straighten it into a line, rebuild a torus conic, rebuild a face intersection, or trim
 * the existing curve to the vertex parameters. Replacements are only collected during the walk and
 * are written after every edge has passed. A false return from inside the walk therefore leaves
 * all edges untouched. The two local functions at the end build diagnostic text for the trace.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {

        /// <summary>
        /// Returns false when the shell or its edge list is null, when an edge cannot be evaluated
        /// or gets no acceptable replacement, or when a face boundary rebuild fails. Otherwise it
        /// returns true, including when no edge needed a change. normalizedEdgeCount and
        /// maximumResidual are set only when at least one edge was replaced. maximumEndpointError
        /// grows while edges are checked, so after a false return it holds the largest probe
        /// distance seen up to that point.
        /// </summary>
        private static bool IxviToTryNormalizeFinalEdgeCurveIntervals(
            GeoObject.Shell shell,
            Action<string> trace,
            out int normalizedEdgeCount,
            out double maximumEndpointError,
            out double maximumResidual)
        {
            // The out values are set first so that every return path, including the early false
            // returns, leaves them defined.
            normalizedEdgeCount = 0;
            maximumEndpointError = 0.0;
            maximumResidual = 0.0;
            // Without an edge list there is nothing to normalize, and a null shell counts as
            // failure rather than as success.
            if (shell?.Edges == null)
            {
                return false;
            }
            // The scale starts at 1, so very small models still use a tolerance of at least 1e-9
            // from the scale term. For example, an extent size of 250 and a longest
            // vertex-to-vertex distance of 300 give a modelScale of 300.
            double modelScale = 1.0;
            try
            {
                // Any exception from GetExtent is swallowed. A non-finite size is also ignored. In
                // both cases the scale then rests only on the vertex distances below.
                BoundingCube extent = shell.GetExtent(0.0);
                double extentSize = extent.Size;
                if (double.IsFinite(extentSize))
                {
                    modelScale = Math.Max(modelScale, extentSize);
                }
            }
            catch
            {
            }
            foreach (GeoObject.Edge edge in shell.Edges)
            {
                if (edge?.Vertex1 != null && edge.Vertex2 != null)
                {
                    // Between two points, the | operator is used throughout this method as their
                    // distance. Here it measures the chord between an edge's two vertices, and the
                    // longest such chord can raise the scale.
                    double vertexDistance = edge.Vertex1.Position | edge.Vertex2.Position;
                    if (double.IsFinite(vertexDistance))
                    {
                        modelScale = Math.Max(modelScale, vertexDistance);
                    }
                }
            }
            // Both tolerances take the larger of a multiple of Precision.eps and a relative term.
            // With modelScale 300 the relative term is 3e-7, which wins whenever it exceeds 5 *
            // eps. The collapsed-junction tolerance uses eps * 100, so it is never smaller than
            // geometricTolerance. It is strictly larger only when eps * 100 exceeds modelScale *
            // 1e-9.
            double geometricTolerance = Math.Max(Precision.eps * 5.0, modelScale * 1.0e-9);
            double collapsedJunctionTolerance = Math.Max(Precision.eps * 100.0, modelScale * 1.0e-9);
            // This is an absolute tolerance on curve parameters, which are used in the 0..1 range
            // further down. It snaps values such as 1e-13 to exactly 0 or 1, and it rejects
            // intervals whose length is practically zero.
            double parameterRoundoffTolerance = 1.0e-12;
            // Every trace call uses the null-conditional operator, so passing a null trace only
            // silences diagnostics and never changes the result.
            trace?.Invoke(
                "final shared-edge normalization tolerance=" + geometricTolerance.ToString("G17") +
                " scale=" + modelScale.ToString("G17"));
            // These three dictionaries are keyed by edge and hold the new 3D curve and the new
            // primary and secondary pcurves. They are written back only after the whole loop,
            // which is why a false return inside the loop changes no edge. Every accepting branch
            // ends with continue, so each edge is added at most once per dictionary.
            Dictionary<GeoObject.Edge, GeoObject.ICurve> replacements = new Dictionary<GeoObject.Edge, GeoObject.ICurve>();
            Dictionary<GeoObject.Edge, Curve2D.ICurve2D> replacementPrimary = new Dictionary<GeoObject.Edge, Curve2D.ICurve2D>();
            Dictionary<GeoObject.Edge, Curve2D.ICurve2D> replacementSecondary = new Dictionary<GeoObject.Edge, Curve2D.ICurve2D>();
            HashSet<GeoObject.Edge> lightweightNormalizedEdges = new HashSet<GeoObject.Edge>();
            // Faces whose edges received new geometry. The set removes duplicates, so a face
            // shared by several repaired edges has its boundary rebuilt only once.
            HashSet<GeoObject.Face> affectedFaces = new HashSet<GeoObject.Face>();
            // This value collects residuals of replaced edges, and also of collapsed edges that
            // were kept unchanged. It is copied to maximumResidual only if something was replaced.
            double accumulatedMaximumResidual = 0.0;
            foreach (GeoObject.Edge edge in shell.Edges)
            {
                // Edges without a 3D curve or without two distinct vertices are skipped unchanged.
                // This includes closed edges that start and end at the same vertex.
                if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null || ReferenceEquals(edge.Vertex1, edge.Vertex2))
                {
                    continue;
                }
                double startError;
                double endError;
                double interiorStartError;
                double interiorEndError;
                try
                {
                    // Four probes are taken: the curve ends against their vertices, and points
                    // just inside each end (at parameter 1e-9 and 1 - 1e-9) against the same
                    // vertices. The inner probes still catch a curve whose reported end point
                    // matches but whose parameterization near that end lies away from the vertex.
                    startError = edge.Curve3D.StartPoint | edge.Vertex1.Position;
                    endError = edge.Curve3D.EndPoint | edge.Vertex2.Position;
                    interiorStartError = edge.Curve3D.PointAt(1.0e-9) | edge.Vertex1.Position;
                    interiorEndError = edge.Curve3D.PointAt(1.0 - 1.0e-9) | edge.Vertex2.Position;
                }
                catch
                {
                    // A failure while evaluating any single edge aborts the whole normalization
                    // before anything is written.
                    return false;
                }
                if (!double.IsFinite(startError) || !double.IsFinite(endError) ||
                    !double.IsFinite(interiorStartError) || !double.IsFinite(interiorEndError))
                {
                    return false;
                }
                // The endpoint error reported to the caller is the largest of all four probes over
                // every edge checked so far.
                maximumEndpointError = Math.Max(
                    maximumEndpointError,
                    Math.Max(Math.Max(startError, endError), Math.Max(interiorStartError, interiorEndError)));
                // An edge counts as consistent only when all four probes are within tolerance.
                // Such an edge is left as it is and does not count as normalized.
                if (startError <= geometricTolerance && endError <= geometricTolerance &&
                    interiorStartError <= geometricTolerance && interiorEndError <= geometricTolerance)
                {
                    continue;
                }
                trace?.Invoke(
                    "final shared-edge mismatch detected curve=" + edge.Curve3D.GetType().Name +
                    " faces=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                    (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                    " endpointError=" + startError.ToString("G17") + "/" + endError.ToString("G17") +
                    " interiorError=" + interiorStartError.ToString("G17") + "/" +
                    interiorEndError.ToString("G17"));
                // When both faces are Coons surfaces, each boundary is probed for the trace only.
                // Exceptions from the probes are caught and logged, so they cannot change the
                // outcome for this edge.
                if (edge.PrimaryFace?.Surface is CoonsBoundarySurface primaryCoons &&
                    edge.SecondaryFace?.Surface is CoonsBoundarySurface secondaryCoons)
                {
                    try
                    {
                        IxviToTraceCoonsBoundaryCurveProbe("primary", primaryCoons, edge, geometricTolerance, trace);
                        IxviToTraceCoonsBoundaryCurveProbe("secondary", secondaryCoons, edge, geometricTolerance, trace);
                    }
                    catch (Exception ex)
                    {
                        trace?.Invoke(
                            "final Coons boundary probe exception=" + ex.GetType().Name);
                    }
                }
                // Reaching this point means at least one probe exceeded the tolerance. If both
                // true endpoints are within tolerance, an inner probe is the one that failed. For
                // a surface curve shared by a Coons face and a cylindrical face, that pattern is
                // accepted and the edge is kept unchanged rather than repaired.
                bool singularSurfaceCurveEndpoint =
                    edge.Curve3D is GeoObject.SurfaceCurve &&
                    startError <= geometricTolerance &&
                    endError <= geometricTolerance &&
                    ((edge.PrimaryFace?.Surface is CoonsBoundarySurface &&
                      edge.SecondaryFace?.Surface is GeoObject.CylindricalSurface) ||
                     (edge.SecondaryFace?.Surface is CoonsBoundarySurface &&
                      edge.PrimaryFace?.Surface is GeoObject.CylindricalSurface));
                if (singularSurfaceCurveEndpoint)
                {
                    trace?.Invoke(
                        "final shared-edge singular endpoint interval preserved faces=" +
                        (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                        (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                        " endpointError=" + startError.ToString("G17") + "/" + endError.ToString("G17") +
                        " interiorError=" + interiorStartError.ToString("G17") + "/" + interiorEndError.ToString("G17"));
                    continue;
                }
                // The next flags restrict the collapsed-junction preservation below. At least one
                // face must be Coons or rolling-ball fillet, and both faces must be one of the
                // seven listed surface kinds.
                bool touchesCoonsOrFilletFace =
                    edge.PrimaryFace?.Surface is CoonsBoundarySurface ||
                    edge.PrimaryFace?.Surface is RollingBallFilletSurface ||
                    edge.SecondaryFace?.Surface is CoonsBoundarySurface ||
                    edge.SecondaryFace?.Surface is RollingBallFilletSurface;
                bool primaryCanSupportTrim =
                    edge.PrimaryFace?.Surface is CoonsBoundarySurface ||
                    edge.PrimaryFace?.Surface is RollingBallFilletSurface ||
                    edge.PrimaryFace?.Surface is GeoObject.RuledSurface ||
                    edge.PrimaryFace?.Surface is GeoObject.SphericalSurface ||
                    edge.PrimaryFace?.Surface is GeoObject.CylindricalSurface ||
                    edge.PrimaryFace?.Surface is GeoObject.PlaneSurface ||
                    edge.PrimaryFace?.Surface is GeoObject.ConicalSurface;
                bool secondaryCanSupportTrim =
                    edge.SecondaryFace?.Surface is CoonsBoundarySurface ||
                    edge.SecondaryFace?.Surface is RollingBallFilletSurface ||
                    edge.SecondaryFace?.Surface is GeoObject.RuledSurface ||
                    edge.SecondaryFace?.Surface is GeoObject.SphericalSurface ||
                    edge.SecondaryFace?.Surface is GeoObject.CylindricalSurface ||
                    edge.SecondaryFace?.Surface is GeoObject.PlaneSurface ||
                    edge.SecondaryFace?.Surface is GeoObject.ConicalSurface;
                bool canUseCoonsTrim = primaryCanSupportTrim && secondaryCanSupportTrim;
                // The preservation test uses the wider collapsed-junction tolerance. It can only
                // trigger when that tolerance exceeds geometricTolerance, that is when the edge's
                // worst probe falls between the two.
                double collapsedJunctionResidual = collapsedJunctionTolerance;
                if (edge.Curve3D is GeoObject.SurfaceCurve &&
                    startError <= collapsedJunctionResidual &&
                    endError <= collapsedJunctionResidual &&
                    interiorStartError <= collapsedJunctionResidual &&
                    interiorEndError <= collapsedJunctionResidual &&
                    touchesCoonsOrFilletFace &&
                    canUseCoonsTrim)
                {
                    double directCollapsedResidual = 0.0;
                    bool directSampleOk = true;
                    try
                    {
                        // Each face's pcurve is sampled at 33 evenly spaced parameters (t = i/32).
                        // The surface point at each sample is compared with the 3D curve. A
                        // missing pcurve or any exception marks the sampling as failed, and
                        // preservation is then skipped.
                        GeoObject.Face[] directSupports = { edge.PrimaryFace, edge.SecondaryFace };
                        foreach (GeoObject.Face support in directSupports)
                        {
                            Curve2D.ICurve2D support2D = edge.Curve2D(support);
                            if (support2D == null)
                            {
                                directSampleOk = false;
                                break;
                            }
                            // The pcurve runs in the edge's direction on that face. When the edge
                            // is not forward on the face, the 3D curve is read at 1 - t, so both
                            // samples refer to the same location.
                            bool forward = edge.Forward(support);
                            for (int i = 0; i <= 32; i++)
                            {
                                double t = i / 32.0;
                                GeoPoint point3D = edge.Curve3D.PointAt(forward ? t : 1.0 - t);
                                GeoPoint support3D = support.Surface.PointAt(support2D.PointAt(t));
                                directCollapsedResidual = Math.Max(directCollapsedResidual, point3D | support3D);
                            }
                        }
                    }
                    catch
                    {
                        directSampleOk = false;
                    }
                    // If both pcurves stay within the collapsed tolerance of the 3D curve, the
                    // edge is kept as it is. Its residual still feeds the accumulated maximum, but
                    // the edge is not counted as normalized.
                    if (directSampleOk && double.IsFinite(directCollapsedResidual) &&
                        directCollapsedResidual <= collapsedJunctionResidual)
                    {
                        accumulatedMaximumResidual = Math.Max(
                            accumulatedMaximumResidual,
                            Math.Max(directCollapsedResidual, Math.Max(startError, endError)));
                        trace?.Invoke(
                            "final collapsed generated endpoint preserved endpoint=" +
                            startError.ToString("G17") + "/" + endError.ToString("G17") +
                            " residual=" + directCollapsedResidual.ToString("G17"));
                        continue;
                    }
                }
                // The Coons face is taken from the primary side when both sides qualify. The other
                // face becomes the support. When neither face is Coons, coonsFace is null and the
                // branch below is not entered.
                GeoObject.Face coonsFace =
                    edge.PrimaryFace?.Surface is CoonsBoundarySurface ? edge.PrimaryFace :
                    (edge.SecondaryFace?.Surface is CoonsBoundarySurface ? edge.SecondaryFace : null);
                GeoObject.Face supportFace = ReferenceEquals(coonsFace, edge.PrimaryFace) ? edge.SecondaryFace : edge.PrimaryFace;
                bool fillet = supportFace?.Surface is RollingBallFilletSurface;
                if (coonsFace != null && fillet && edge.Curve3D is GeoObject.SurfaceCurve)
                {
                    try
                    {
                        // The Coons pcurve is cloned, and cloned again for the 3D surface curve.
                        // As a result, the later reversal of coonsBoundary2D and the stored pcurve
                        // copies never share an object with boundary3D.
                        Curve2D.ICurve2D coonsBoundary2D = edge.Curve2D(coonsFace)?.Clone();
                        GeoObject.ICurve boundary3D = coonsBoundary2D == null ? null :
                            new GeoObject.SurfaceCurve(coonsFace.Surface, coonsBoundary2D.Clone());
                        if (boundary3D != null)
                        {
                            // The Coons boundary may run either way relative to the edge. It is
                            // reversed when swapping the vertices gives a smaller endpoint error,
                            // and that smaller error is kept for the acceptance test.
                            double boundaryOrientationError = Math.Max(
                                boundary3D.StartPoint | edge.Vertex1.Position,
                                boundary3D.EndPoint | edge.Vertex2.Position);
                            double boundaryReversedError = Math.Max(
                                boundary3D.StartPoint | edge.Vertex2.Position,
                                boundary3D.EndPoint | edge.Vertex1.Position);
                            if (boundaryReversedError < boundaryOrientationError)
                            {
                                coonsBoundary2D.Reverse();
                                boundary3D = new GeoObject.SurfaceCurve(coonsFace.Surface, coonsBoundary2D.Clone());
                                boundaryOrientationError = boundaryReversedError;
                            }
                            // The restored boundary is projected into the support face's parameter
                            // space to obtain the support pcurve.
                            Curve2D.ICurve2D supportBoundary2D = supportFace.Surface.GetProjectedCurve(boundary3D, 0.0);
                            bool coonsForward = edge.Forward(coonsFace);
                            bool supportForward = edge.Forward(supportFace);
                            // The stored pcurves are reversed for faces on which the edge is not
                            // forward. This matches how the edge pcurves are oriented elsewhere in
                            // this method.
                            Curve2D.ICurve2D coonsPCurve = coonsBoundary2D.Clone();
                            Curve2D.ICurve2D supportPCurve = supportBoundary2D == null ? null : supportBoundary2D.Clone();
                            if (!coonsForward)
                            {
                                coonsPCurve.Reverse();
                            }
                            if (supportPCurve != null && !supportForward)
                            {
                                supportPCurve.Reverse();
                            }
                            double boundarySurfaceResidual = 0.0;
                            if (supportPCurve != null)
                            {
                                // The residual compares the boundary with the support surface at
                                // 33 parameters, using the projected curve before any orientation
                                // change. Without a projection the residual is infinite, so the
                                // candidate is rejected.
                                for (int i = 0; i <= 32; i++)
                                {
                                    double t = i / 32.0;
                                    GeoPoint coonsPoint = boundary3D.PointAt(t);
                                    GeoPoint supportPoint = supportFace.Surface.PointAt(supportBoundary2D.PointAt(t));
                                    boundarySurfaceResidual = Math.Max(boundarySurfaceResidual, coonsPoint | supportPoint);
                                }
                            }
                            else boundarySurfaceResidual = double.PositiveInfinity;
                            // The restored boundary replaces the edge only if it fits both
                            // vertices and lies on the support surface within geometricTolerance.
                            if (boundaryOrientationError <= geometricTolerance &&
                                double.IsFinite(boundarySurfaceResidual) &&
                                boundarySurfaceResidual <= geometricTolerance)
                            {
                                replacements.Add(edge, boundary3D);
                                // The pcurves are filed under primary or secondary according to
                                // which side holds the Coons face. This keeps each pcurve paired
                                // with its own face's surface.
                                if (ReferenceEquals(coonsFace, edge.PrimaryFace))
                                {
                                    replacementPrimary.Add(edge, coonsPCurve);
                                    replacementSecondary.Add(edge, supportPCurve);
                                }
                                else
                                {
                                    replacementSecondary.Add(edge, coonsPCurve);
                                    replacementPrimary.Add(edge, supportPCurve);
                                }
                                affectedFaces.Add(coonsFace);
                                affectedFaces.Add(supportFace);
                                accumulatedMaximumResidual = Math.Max(
                                    accumulatedMaximumResidual, Math.Max(boundaryOrientationError, boundarySurfaceResidual));
                                trace?.Invoke("final Coons/rolling boundary restored endpoint=" +
                                    boundaryOrientationError.ToString("G17") + " residual=" +
                                    boundarySurfaceResidual.ToString("G17"));
                                continue;
                            }
                            // A rejected or failed Coons candidate is only traced. The edge then
                            // falls through to the later repair strategies.
                            trace?.Invoke("final Coons/rolling boundary candidate rejected endpoint=" +
                                boundaryOrientationError.ToString("G17") + " residual=" +
                                boundarySurfaceResidual.ToString("G17"));
                        }
                    }
                    catch (Exception ex)
                    {
                        trace?.Invoke("final Coons/rolling boundary candidate exception=" +
                            ex.GetType().Name + ": " + ex.Message);
                    }
                }
                // This case covers a B-spline edge between a ruled face and a planar face whose
                // probes are all within the collapsed-junction tolerance. That tolerance uses the
                // same formula as above, so the case only applies to mismatches in the band
                // between the two tolerances.
                bool ruledPlanarSeam =
                    edge.Curve3D is GeoObject.BSpline &&
                    ((edge.PrimaryFace?.Surface is GeoObject.RuledSurface &&
                      edge.SecondaryFace?.Surface is GeoObject.PlaneSurface) ||
                     (edge.SecondaryFace?.Surface is GeoObject.RuledSurface &&
                      edge.PrimaryFace?.Surface is GeoObject.PlaneSurface));
                double ruledPlanarTolerance = Math.Max(Precision.eps * 100.0, modelScale * 1.0e-9);
                if (ruledPlanarSeam &&
                    startError <= ruledPlanarTolerance && endError <= ruledPlanarTolerance &&
                    interiorStartError <= ruledPlanarTolerance && interiorEndError <= ruledPlanarTolerance)
                {
                    try
                    {
                        // The candidate is a straight 3D line between the two vertices. Its
                        // pcurves are straight uv lines between the vertices' parameter positions
                        // on the primary and the secondary surface.
                        GeoObject.Line ruledLine = GeoObject.Line.Construct();
                        ruledLine.SetTwoPoints(edge.Vertex1.Position, edge.Vertex2.Position);
                        Curve2D.ICurve2D ruled2D = new Curve2D.Line2D(
                            edge.PrimaryFace.Surface.PositionOf(edge.Vertex1.Position),
                            edge.PrimaryFace.Surface.PositionOf(edge.Vertex2.Position));
                        Curve2D.ICurve2D plane2D = new Curve2D.Line2D(
                            edge.SecondaryFace.Surface.PositionOf(edge.Vertex1.Position),
                            edge.SecondaryFace.Surface.PositionOf(edge.Vertex2.Position));
                        double oldResidual = 0.0;
                        double ruledResidual = 0.0;
                        double planeResidual = 0.0;
                        // At 33 samples the line is compared with the old curve at the same
                        // parameter, and with each surface evaluated along its uv line. This
                        // checks that the seam really is straight, both in space and in each
                        // surface's parameters.
                        for (int i = 0; i <= 32; ++i)
                        {
                            double t = i / 32.0;
                            GeoPoint candidate = ruledLine.PointAt(t);
                            oldResidual = Math.Max(oldResidual, candidate | edge.Curve3D.PointAt(t));
                            ruledResidual = Math.Max(ruledResidual,
                                candidate | edge.PrimaryFace.Surface.PointAt(ruled2D.PointAt(t)));
                            planeResidual = Math.Max(planeResidual,
                                candidate | edge.SecondaryFace.Surface.PointAt(plane2D.PointAt(t)));
                        }
                        trace?.Invoke("final ruled/planar seam candidate old=" +
                            oldResidual.ToString("G17") + " surfaces=" +
                            ruledResidual.ToString("G17") + "/" + planeResidual.ToString("G17"));
                        // The line must stay close to the old curve within the wider tolerance. It
                        // must also stay on both surfaces within geometricTolerance.
                        if (double.IsFinite(oldResidual) && double.IsFinite(ruledResidual) &&
                            double.IsFinite(planeResidual) &&
                            oldResidual <= ruledPlanarTolerance &&
                            ruledResidual <= geometricTolerance && planeResidual <= geometricTolerance)
                        {
                            Curve2D.ICurve2D primary2D = ruled2D.Clone();
                            Curve2D.ICurve2D secondary2D = plane2D.Clone();
                            // The uv lines are built from Vertex1 to Vertex2, so they are reversed
                            // for faces on which the edge is not forward before they are stored.
                            if (!edge.Forward(edge.PrimaryFace)) primary2D.Reverse();
                            if (!edge.Forward(edge.SecondaryFace)) secondary2D.Reverse();
                            replacements.Add(edge, ruledLine);
                            replacementPrimary.Add(edge, primary2D);
                            replacementSecondary.Add(edge, secondary2D);
                            lightweightNormalizedEdges.Add(edge);
                            affectedFaces.Add(edge.PrimaryFace);
                            affectedFaces.Add(edge.SecondaryFace);
                            accumulatedMaximumResidual = Math.Max(
                                accumulatedMaximumResidual, Math.Max(ruledResidual, planeResidual));
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        trace?.Invoke("final ruled/planar seam candidate exception=" +
                            ex.GetType().Name + ": " + ex.Message);
                    }
                }
                // A line edge whose probes are all within the larger of the collapsed tolerance
                // and eps * 1000 is rebuilt as an exact line between the vertices. Its pcurves
                // come from projecting that line onto both surfaces.
                if (edge.Curve3D is GeoObject.Line &&
                    startError <= Math.Max(collapsedJunctionTolerance, Precision.eps * 1000.0) &&
                    endError <= Math.Max(collapsedJunctionTolerance, Precision.eps * 1000.0) &&
                    interiorStartError <= Math.Max(collapsedJunctionTolerance, Precision.eps * 1000.0) &&
                    interiorEndError <= Math.Max(collapsedJunctionTolerance, Precision.eps * 1000.0) &&
                    edge.PrimaryFace?.Surface != null && edge.SecondaryFace?.Surface != null)
                {
                    try
                    {
                        GeoObject.Line collapsedLine = GeoObject.Line.Construct();
                        collapsedLine.SetTwoPoints(edge.Vertex1.Position, edge.Vertex2.Position);
                        Curve2D.ICurve2D primary2D = edge.PrimaryFace.Surface.GetProjectedCurve(collapsedLine, 0.0);
                        Curve2D.ICurve2D secondary2D = edge.SecondaryFace.Surface.GetProjectedCurve(collapsedLine, 0.0);
                        if (primary2D != null && secondary2D != null)
                        {
                            double oldResidual = 0.0;
                            double primaryResidual = 0.0;
                            double secondaryResidual = 0.0;
                            GeoPoint oldStart = edge.Curve3D.StartPoint;
                            GeoVector oldDirection = edge.Curve3D.EndPoint - oldStart;
                            double oldLengthSquared = oldDirection * oldDirection;
                            // If the old line has a practically zero length, no perpendicular
                            // distance can be computed. The loop then moves on to the next edge,
                            // leaving this edge unchanged and recording no replacement for it.
                            if (oldLengthSquared <= Precision.eps * Precision.eps)
                            {
                                continue;
                            }
                            for (int i = 0; i <= 32; ++i)
                            {
                                double t = i / 32.0;
                                GeoPoint candidate = collapsedLine.PointAt(t);
                                // oldResidual is the distance from each candidate point to the
                                // infinite line through the old curve, found by orthogonal
                                // projection. For example, with start (0,0,0), direction (2,0,0)
                                // and candidate (1,0.001,0), along is 2/4 = 0.5, the foot point is
                                // (1,0,0), and the distance is 0.001.
                                double along = (candidate - oldStart) * oldDirection / oldLengthSquared;
                                oldResidual = Math.Max(oldResidual, (oldStart + along * oldDirection) | candidate);
                                primaryResidual = Math.Max(primaryResidual,
                                    candidate | edge.PrimaryFace.Surface.PointAt(primary2D.PointAt(t)));
                                secondaryResidual = Math.Max(secondaryResidual,
                                    candidate | edge.SecondaryFace.Surface.PointAt(secondary2D.PointAt(t)));
                            }
                            trace?.Invoke("final collapsed-junction line candidate old=" +
                                oldResidual.ToString("G17") + " surfaces=" +
                                primaryResidual.ToString("G17") + "/" + secondaryResidual.ToString("G17"));
                            // The new line is accepted only if it deviates sideways from the old
                            // line by no more than the widened tolerance. Its projected pcurves
                            // must also reproduce it within geometricTolerance.
                            if (double.IsFinite(oldResidual) && double.IsFinite(primaryResidual) &&
                                double.IsFinite(secondaryResidual) &&
                                oldResidual <= Math.Max(collapsedJunctionTolerance, Precision.eps * 1000.0) &&
                                primaryResidual <= geometricTolerance && secondaryResidual <= geometricTolerance)
                            {
                                Curve2D.ICurve2D oriented2D = primary2D.Clone();
                                Curve2D.ICurve2D oriented2DSecondary = secondary2D.Clone();
                                if (!edge.Forward(edge.PrimaryFace)) oriented2D.Reverse();
                                if (!edge.Forward(edge.SecondaryFace)) oriented2DSecondary.Reverse();
                                replacements.Add(edge, collapsedLine);
                                replacementPrimary.Add(edge, oriented2D);
                                replacementSecondary.Add(edge, oriented2DSecondary);
                                lightweightNormalizedEdges.Add(edge);
                                affectedFaces.Add(edge.PrimaryFace);
                                affectedFaces.Add(edge.SecondaryFace);
                                accumulatedMaximumResidual = Math.Max(
                                    accumulatedMaximumResidual, Math.Max(primaryResidual, secondaryResidual));
                                continue;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        trace?.Invoke("final collapsed-junction line candidate exception=" +
                            ex.GetType().Name + ": " + ex.Message);
                    }
                }
                // Only surface curves, interpolated dual-surface curves, B-splines and ellipses
                // can go on to the later strategies. Any other curve type that was not repaired
                // above is traced in detail and fails the whole method. This includes a line
                // outside the collapsed band.
                if (!(edge.Curve3D is GeoObject.SurfaceCurve || edge.Curve3D is InterpolatedDualSurfaceCurve
                    || edge.Curve3D is GeoObject.BSpline || edge.Curve3D is GeoObject.Ellipse))
                {
                    // The face indices are -1 when a face is not in the shell's face array. They
                    // serve only the diagnostic text.
                    int primaryFaceIndex = Array.IndexOf(shell.Faces, edge.PrimaryFace);
                    int secondaryFaceIndex = Array.IndexOf(shell.Faces, edge.SecondaryFace);
                    string curveEndpointDiagnostic = "curve-endpoints=unavailable";
                    try
                    {
                        curveEndpointDiagnostic = "curve-endpoints=" + edge.Curve3D.StartPoint.ToString() +
                            "->" + edge.Curve3D.EndPoint.ToString();
                    }
                    catch
                    {
                    }
                    // The curve endpoints are read again outside the try block. An exception here
                    // would leave the method, whereas the text above falls back to an
                    // "unavailable" marker.
                    GeoPoint curveStart = edge.Curve3D.StartPoint;
                    GeoPoint curveEnd = edge.Curve3D.EndPoint;
                    string supportDiagnostic =
                        "support-residuals=v1(" +
                        PointSurfaceResidual(edge.PrimaryFace, edge.Vertex1.Position).ToString("G17") + "," +
                        PointSurfaceResidual(edge.SecondaryFace, edge.Vertex1.Position).ToString("G17") + ") c1(" +
                        PointSurfaceResidual(edge.PrimaryFace, curveStart).ToString("G17") + "," +
                        PointSurfaceResidual(edge.SecondaryFace, curveStart).ToString("G17") + ") v2(" +
                        PointSurfaceResidual(edge.PrimaryFace, edge.Vertex2.Position).ToString("G17") + "," +
                        PointSurfaceResidual(edge.SecondaryFace, edge.Vertex2.Position).ToString("G17") + ") c2(" +
                        PointSurfaceResidual(edge.PrimaryFace, curveEnd).ToString("G17") + "," +
                        PointSurfaceResidual(edge.SecondaryFace, curveEnd).ToString("G17") + ")";
                    trace?.Invoke(
                        "final shared-edge normalization rejected curve=" + edge.Curve3D.GetType().Name +
                        " edge=" + edge.GetHashCode().ToString() +
                        " faces=" + primaryFaceIndex.ToString() + "/" + secondaryFaceIndex.ToString() +
                        "(" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                        (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") + ")" +
                        " vertices=" + edge.Vertex1.Position.ToString() + "->" + edge.Vertex2.Position.ToString() +
                        " " + curveEndpointDiagnostic +
                        " endpointError=" + startError.ToString("G17") + "/" + endError.ToString("G17") +
                        " " + supportDiagnostic +
                        " incident-v1=" + IncidentEdgeBrief(edge.Vertex1) +
                        " incident-v2=" + IncidentEdgeBrief(edge.Vertex2));
                    return false;
                }
                // A ruled face paired with a Coons face is excluded from the support-intersection
                // rebuild below. It can still reach the exact-trim fallback.
                bool ruledCoonsParameterMismatch =
                    (edge.PrimaryFace?.Surface is GeoObject.RuledSurface &&
                     edge.SecondaryFace?.Surface is CoonsBoundarySurface) ||
                    (edge.SecondaryFace?.Surface is GeoObject.RuledSurface &&
                     edge.PrimaryFace?.Surface is CoonsBoundarySurface);
                // This case covers an ellipse edge between a torus and a cylinder or
                // linear-extrusion surface. It is handled by trying simple uv lines on the torus
                // instead of rebuilding the intersection.
                bool torusConicMismatch =
                    edge.Curve3D is GeoObject.Ellipse &&
                    ((edge.PrimaryFace?.Surface is GeoObject.ToroidalSurface &&
                      (edge.SecondaryFace?.Surface is GeoObject.CylindricalSurface ||
                       edge.SecondaryFace?.Surface is GeoObject.SurfaceOfLinearExtrusion)) ||
                     (edge.SecondaryFace?.Surface is GeoObject.ToroidalSurface &&
                      (edge.PrimaryFace?.Surface is GeoObject.CylindricalSurface ||
                       edge.PrimaryFace?.Surface is GeoObject.SurfaceOfLinearExtrusion)));
                if (torusConicMismatch)
                {
                    // The torus side is checked on the primary face first. The other face is the
                    // support on which each candidate must lie.
                    GeoObject.Face torus = edge.PrimaryFace.Surface is GeoObject.ToroidalSurface ? edge.PrimaryFace : edge.SecondaryFace;
                    GeoObject.Face support = ReferenceEquals(torus, edge.PrimaryFace) ? edge.SecondaryFace : edge.PrimaryFace;
                    try
                    {
                        // Both vertices are placed in torus parameters. h1 is then adjusted by
                        // reference against h0 before any candidate uses it.
                        GeoPoint2D h0 = torus.Surface.PositionOf(edge.Vertex1.Position);
                        GeoPoint2D h1 = torus.Surface.PositionOf(edge.Vertex2.Position);
                        IxviToAlignPeriodicToReference(torus.Surface, h0, ref h1);
                        // There are three candidate pcurves on the torus: the direct uv segment,
                        // one that keeps the first coordinate fixed, and one that keeps the second
                        // coordinate fixed. Each one starts at h0. Only the direct segment is sure
                        // to end at h1; the other two are judged by their endpoint error like any
                        // candidate.
                        List<Curve2D.ICurve2D> candidates = new List<Curve2D.ICurve2D>
                        {
                            new Curve2D.Line2D(h0, h1),
                            new Curve2D.Line2D(new GeoPoint2D(h0.x, h0.y), new GeoPoint2D(h0.x, h1.y)),
                            new Curve2D.Line2D(new GeoPoint2D(h0.x, h0.y), new GeoPoint2D(h1.x, h0.y)),
                        };
                        GeoObject.ICurve bestCurve = null;
                        Curve2D.ICurve2D bestPCurve = null;
                        Curve2D.ICurve2D bestSupportPCurve = null;
                        double bestResidual = double.MaxValue;
                        foreach (Curve2D.ICurve2D candidate in candidates)
                        {
                            GeoObject.ICurve candidateCurve = new GeoObject.SurfaceCurve(torus.Surface, candidate);
                            double residual = Math.Max(
                                candidateCurve.StartPoint | edge.Vertex1.Position,
                                candidateCurve.EndPoint | edge.Vertex2.Position);
                            const int testSamples = 32;
                            // The support-distance sampling stops as soon as the residual exceeds
                            // the tolerance, because that candidate can no longer be accepted.
                            for (int sample = 0; sample <= testSamples && residual <= geometricTolerance; sample++)
                            {
                                residual = Math.Max(
                                    residual,
                                    Math.Abs(support.Surface.GetDistance(candidateCurve.PointAt(sample / (double)testSamples))));
                            }
                            if (!double.IsFinite(residual) || residual > geometricTolerance)
                            {
                                continue;
                            }
                            // A candidate that lies on the support surface is projected onto it. A
                            // failed projection drops the candidate.
                            Curve2D.ICurve2D supportPCurve2D = support.Surface.GetProjectedCurve(candidateCurve, 0.0);
                            if (supportPCurve2D == null)
                            {
                                continue;
                            }
                            // The projected curve may run against the candidate. Both directions
                            // are sampled, and the curve is reversed when the reversed fit is
                            // better, so that its parameter t matches the candidate's parameter t.
                            double forwardSupportResidual = 0.0;
                            double reversedSupportResidual = 0.0;
                            for (int sample = 0; sample <= testSamples; sample++)
                            {
                                double t = sample / (double)testSamples;
                                GeoPoint candidatePoint = candidateCurve.PointAt(t);
                                forwardSupportResidual = Math.Max(
                                    forwardSupportResidual,
                                    candidatePoint | support.Surface.PointAt(supportPCurve2D.PointAt(t)));
                                reversedSupportResidual = Math.Max(
                                    reversedSupportResidual,
                                    candidatePoint | support.Surface.PointAt(supportPCurve2D.PointAt(1.0 - t)));
                            }
                            if (reversedSupportResidual < forwardSupportResidual)
                            {
                                supportPCurve2D.Reverse();
                                forwardSupportResidual = reversedSupportResidual;
                            }
                            residual = Math.Max(residual, forwardSupportResidual);
                            // Among the candidates within tolerance, the one with the smallest
                            // combined residual is kept. Ties keep the earlier candidate, since
                            // the comparison is strict.
                            if (double.IsFinite(residual) && residual <= geometricTolerance && residual < bestResidual)
                            {
                                bestCurve = candidateCurve;
                                bestPCurve = candidate.Clone();
                                bestSupportPCurve = supportPCurve2D;
                                bestResidual = residual;
                            }
                        }
                        if (bestCurve != null && bestPCurve != null && bestSupportPCurve != null)
                        {
                            // Keep the stored pcurves aligned with Edge.Forward of each face.
                            if (!edge.Forward(torus))
                            {
                                bestPCurve.Reverse();
                            }
                            if (!edge.Forward(support))
                            {
                                bestSupportPCurve.Reverse();
                            }
                            // The torus pcurve and the support pcurve are filed under whichever
                            // side, primary or secondary, holds each face.
                            replacements.Add(edge, bestCurve);
                            if (ReferenceEquals(torus, edge.PrimaryFace))
                            {
                                replacementPrimary.Add(edge, bestPCurve);
                                replacementSecondary.Add(edge, bestSupportPCurve);
                            }
                            else
                            {
                                replacementSecondary.Add(edge, bestPCurve);
                                replacementPrimary.Add(edge, bestSupportPCurve);
                            }
                            affectedFaces.Add(torus);
                            affectedFaces.Add(support);
                            accumulatedMaximumResidual = Math.Max(accumulatedMaximumResidual, bestResidual);
                            trace?.Invoke("final torus/support conic rebuilt residual=" + bestResidual.ToString("G17"));
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed torus rebuild is traced, and the edge continues to the
                        // remaining strategies.
                        trace?.Invoke("final torus/support conic rebuild exception=" + ex.GetType().Name + ": " + ex.Message);
                    }
                }
                // This rebuild applies to B-spline and ellipse edges, and to surface curves on a
                // GeneralSweptCurve surface matched by exact type. Both faces need a surface, and
                // the ruled/Coons and torus cases are excluded.
                bool sharedEdgeSupportRebuildCandidate =
                    (edge.Curve3D is GeoObject.BSpline || edge.Curve3D is GeoObject.Ellipse ||
                     (edge.Curve3D is GeoObject.SurfaceCurve &&
                      (edge.PrimaryFace?.Surface?.GetType() == typeof(GeneralSweptCurve) ||
                       edge.SecondaryFace?.Surface?.GetType() == typeof(GeneralSweptCurve)))) &&
                    !ruledCoonsParameterMismatch && !torusConicMismatch &&
                    edge.PrimaryFace?.Surface != null && edge.SecondaryFace?.Surface != null;
                if (sharedEdgeSupportRebuildCandidate)
                {
                    try
                    {
                        // The helper receives both vertex positions and the tolerance, and is
                        // expected to produce a new boundary curve for the edge's two faces.
                        GeoObject.ICurve rebuilt = IxviToRebuildStableFaceIntersectionBoundary(
                            edge, edge.Vertex1.Position, edge.Vertex2.Position, geometricTolerance, trace, true);
                        // Only a result that is a dual-surface curve is used. Any other result,
                        // including null, falls through to the exact-trim fallback.
                        if (rebuilt is IDualSurfaceCurve rebuiltDualCurve)
                        {
                            // The rebuilt curve is reversed if it fits the vertices better the
                            // other way round. Its 3D curve is read only after this possible
                            // reversal.
                            double rebuiltOrientationError = Math.Max(
                                rebuilt.StartPoint | edge.Vertex1.Position,
                                rebuilt.EndPoint | edge.Vertex2.Position);
                            double rebuiltReversedError = Math.Max(
                                rebuilt.StartPoint | edge.Vertex2.Position,
                                rebuilt.EndPoint | edge.Vertex1.Position);
                            if (rebuiltReversedError < rebuiltOrientationError)
                            {
                                rebuilt.Reverse();
                                rebuiltOrientationError = rebuiltReversedError;
                            }
                            GeoObject.ICurve rebuilt3D = rebuiltDualCurve.Curve3D?.Clone();
                            // A projection onto each surface is preferred. When a projection
                            // fails, the dual curve's own curve on that surface is used instead.
                            Curve2D.ICurve2D rebuiltPrimary2D = edge.PrimaryFace.Surface.GetProjectedCurve(rebuilt3D, 0.0);
                            if (rebuiltPrimary2D == null)
                            {
                                rebuiltPrimary2D = rebuiltDualCurve.GetCurveOnSurface(edge.PrimaryFace.Surface)?.Clone();
                            }
                            Curve2D.ICurve2D rebuiltSecondary2D = edge.SecondaryFace.Surface.GetProjectedCurve(rebuilt3D, 0.0);
                            if (rebuiltSecondary2D == null)
                            {
                                rebuiltSecondary2D = rebuiltDualCurve.GetCurveOnSurface(edge.SecondaryFace.Surface)?.Clone();
                            }
                            bool primaryForward = edge.Forward(edge.PrimaryFace);
                            bool secondaryForward = edge.Forward(edge.SecondaryFace);
                            if (rebuiltPrimary2D != null && !primaryForward)
                            {
                                rebuiltPrimary2D.Reverse();
                            }
                            if (rebuiltSecondary2D != null && !secondaryForward)
                            {
                                rebuiltSecondary2D.Reverse();
                            }
                            // Each pcurve is oriented by its face's Forward flag. The 3D curve is
                            // therefore sampled at 1 - t for faces on which the edge is not
                            // forward. The residual is infinite if any piece is missing or the
                            // endpoints do not fit.
                            double rebuiltSurfaceResidual = 0.0;
                            if (rebuilt3D != null && rebuiltPrimary2D != null && rebuiltSecondary2D != null &&
                                rebuiltOrientationError <= geometricTolerance)
                            {
                                for (int i = 0; i <= 32; ++i)
                                {
                                    double t = i / 32.0;
                                    GeoPoint onPrimary = edge.PrimaryFace.Surface.PointAt(rebuiltPrimary2D.PointAt(t));
                                    GeoPoint onSecondary = edge.SecondaryFace.Surface.PointAt(rebuiltSecondary2D.PointAt(t));
                                    rebuiltSurfaceResidual = Math.Max(
                                        rebuiltSurfaceResidual,
                                        rebuilt3D.PointAt(primaryForward ? t : 1.0 - t) | onPrimary);
                                    rebuiltSurfaceResidual = Math.Max(
                                        rebuiltSurfaceResidual,
                                        rebuilt3D.PointAt(secondaryForward ? t : 1.0 - t) | onSecondary);
                                }
                            }
                            else
                            {
                                rebuiltSurfaceResidual = double.PositiveInfinity;
                            }
                            trace?.Invoke(
                                "final shared-edge support intersection rebuild type=" + rebuilt.GetType().Name +
                                "/" + (rebuilt3D?.GetType().Name ?? "null") +
                                " pcurves=" + (rebuiltPrimary2D?.GetType().Name ?? "null") + "/" + (rebuiltSecondary2D?.GetType().Name ?? "null") +
                                " endpoint=" + rebuiltOrientationError.ToString("G17") + " residual=" + rebuiltSurfaceResidual.ToString("G17"));
                            // The rebuilt curve replaces the edge only if both pcurves reproduce
                            // it within geometricTolerance at all 33 samples.
                            if (double.IsFinite(rebuiltSurfaceResidual) && rebuiltSurfaceResidual <= geometricTolerance)
                            {
                                replacements.Add(edge, rebuilt3D);
                                replacementPrimary.Add(edge, rebuiltPrimary2D);
                                replacementSecondary.Add(edge, rebuiltSecondary2D);
                                affectedFaces.Add(edge.PrimaryFace);
                                affectedFaces.Add(edge.SecondaryFace);
                                accumulatedMaximumResidual = Math.Max(accumulatedMaximumResidual, rebuiltSurfaceResidual);
                                continue;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        trace?.Invoke("final shared-edge support intersection rebuild exception=" + ex.GetType().Name + ": " + ex.Message);
                    }
                }
                // Every special repair failed or did not apply. What remains is to trim an
                // existing curve to the parameters of the two vertices.
                trace?.Invoke(
                    "final shared-edge mismatch faces=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                    (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                    " vertices=" + edge.Vertex1.Position.ToString() + "->" + edge.Vertex2.Position.ToString() +
                    " endpointError=" + startError.ToString("G17") + "/" + endError.ToString("G17") +
                    " interiorError=" + interiorStartError.ToString("G17") + "/" + interiorEndError.ToString("G17"));
                GeoObject.ICurve bestExactCurve = null;
                double bestStart = double.NaN;
                double bestEnd = double.NaN;
                double bestExactStart = double.PositiveInfinity;
                double bestExactEnd = double.PositiveInfinity;
                try
                {
                    // There are up to two candidates: a clone of the edge's own curve, and, for a
                    // surface curve that reports one, its projected source curve. Trimming a clone
                    // leaves the edge's current curve as it is until the replacements are applied.
                    List<GeoObject.ICurve> supportCurves = new List<GeoObject.ICurve>();
                    GeoObject.ICurve ownCurve = edge.Curve3D.Clone();
                    if (ownCurve != null)
                    {
                        supportCurves.Add(ownCurve);
                    }
                    if (edge.Curve3D is GeoObject.SurfaceCurve edgeSurfaceCurve &&
                        edgeSurfaceCurve.TryGetProjectedSourceCurve(out GeoObject.ICurve projectedSourceCurve) &&
                        projectedSourceCurve != null)
                    {
                        supportCurves.Add(projectedSourceCurve);
                    }
                    double bestBidirectionalResidual = double.PositiveInfinity;
                    foreach (GeoObject.ICurve support in supportCurves)
                    {
                        // Vertex1 is located with a start hint of 0 and Vertex2 with a hint of 1.
                        // The distance from each located point to its vertex is that candidate's
                        // residual.
                        double candidateStart = support.PositionOf(edge.Vertex1.Position, 0.0);
                        double candidateEnd = support.PositionOf(edge.Vertex2.Position, 1.0);
                        double candidateExactStart =
                            support.PointAt(candidateStart) | edge.Vertex1.Position;
                        double candidateExactEnd =
                            support.PointAt(candidateEnd) | edge.Vertex2.Position;
                        double candidateResidual = Math.Max(candidateExactStart, candidateExactEnd);
                        trace?.Invoke(
                            "final shared-edge exact candidate curve=" + support.GetType().Name +
                            " parameters=" + candidateStart.ToString("G17") + "->" + candidateEnd.ToString("G17") +
                            " residual=" + candidateExactStart.ToString("G17") + "/" + candidateExactEnd.ToString("G17"));
                        // The candidate whose worse endpoint is smaller wins. Non-finite residuals
                        // are never chosen, and with no finite candidate the method fails.
                        if (double.IsFinite(candidateResidual) && candidateResidual < bestBidirectionalResidual)
                        {
                            bestBidirectionalResidual = candidateResidual;
                            bestExactCurve = support;
                            bestStart = candidateStart;
                            bestEnd = candidateEnd;
                            bestExactStart = candidateExactStart;
                            bestExactEnd = candidateExactEnd;
                        }
                    }
                    if (bestExactCurve == null)
                    {
                        return false;
                    }
                }
                catch
                {
                    return false;
                }
                // The pre-trim residual is recorded even if this edge is then rejected, although
                // the value is reported only when the method succeeds.
                accumulatedMaximumResidual = Math.Max(
                    accumulatedMaximumResidual,
                    Math.Max(bestExactStart, bestExactEnd));
                // The fallback fails if either located point misses its vertex. It also fails if a
                // parameter lies outside -0.001..1.001, or if both parameters are equal within
                // 1e-12. For example, start 0.4 and end 0.4 would produce a zero-length edge.
                if (!double.IsFinite(bestStart) || !double.IsFinite(bestEnd) ||
                    !double.IsFinite(bestExactStart) || !double.IsFinite(bestExactEnd) ||
                    bestExactStart > geometricTolerance || bestExactEnd > geometricTolerance ||
                    bestStart < -0.001 || bestStart > 1.001 || bestEnd < -0.001 || bestEnd > 1.001 ||
                    Math.Abs(bestEnd - bestStart) <= parameterRoundoffTolerance)
                {
                    trace?.Invoke(
                        "final shared-edge normalization rejected parameters=" + bestStart.ToString("G17") + "->" + bestEnd.ToString("G17") +
                        " residual=" + bestExactStart.ToString("G17") + "/" + bestExactEnd.ToString("G17"));
                    return false;
                }
                // Parameters within 1e-12 of 0 or 1 are snapped to those exact values. For
                // example, -3e-13 becomes 0, so the trim hits the curve end exactly.
                if (Math.Abs(bestStart) <= parameterRoundoffTolerance)
                {
                    bestStart = 0.0;
                }
                if (Math.Abs(bestStart - 1.0) <= parameterRoundoffTolerance)
                {
                    bestStart = 1.0;
                }
                if (Math.Abs(bestEnd) <= parameterRoundoffTolerance)
                {
                    bestEnd = 0.0;
                }
                if (Math.Abs(bestEnd - 1.0) <= parameterRoundoffTolerance)
                {
                    bestEnd = 1.0;
                }
                try
                {
                    // When the vertices map in reverse order, the interval is trimmed in ascending
                    // order and then reversed. For example, start 0.8 and end 0.2 give Trim(0.2,
                    // 0.8) followed by Reverse, so the new start lies at old parameter 0.8, on
                    // Vertex1.
                    if (bestStart <= bestEnd)
                    {
                        bestExactCurve.Trim(bestStart, bestEnd);
                    }
                    else
                    {
                        bestExactCurve.Trim(bestEnd, bestStart);
                        bestExactCurve.Reverse();
                    }
                    // The endpoint errors are measured again on the trimmed curve. Trimming can
                    // shift its ends, and the result must still meet both vertices.
                    bestExactStart = bestExactCurve.StartPoint | edge.Vertex1.Position;
                    bestExactEnd = bestExactCurve.EndPoint | edge.Vertex2.Position;
                }
                catch
                {
                    return false;
                }
                accumulatedMaximumResidual = Math.Max(
                    accumulatedMaximumResidual,
                    Math.Max(bestExactStart, bestExactEnd));
                if (!double.IsFinite(bestExactStart) || !double.IsFinite(bestExactEnd) ||
                    bestExactStart > geometricTolerance || bestExactEnd > geometricTolerance)
                {
                    trace?.Invoke(
                        "final shared-edge post-trim rejected residual=" + bestExactStart.ToString("G17") + "/" + bestExactEnd.ToString("G17") + " curve=" + bestExactCurve.GetType().Name);
                    return false;
                }
                // Each face's existing pcurve is trimmed to the same interval and checked against
                // the new 3D curve. The same helper serves the secondary face. If trimming is not
                // possible, no pcurve is stored and the edge keeps its current pcurve for that
                // face.
                if (edge.PrimaryFace != null && edge.Curve2D(edge.PrimaryFace) != null)
                {
                    if (TryGetFinalPrimaryPCurveInterval(edge, edge.PrimaryFace, edge.Curve2D(edge.PrimaryFace), edge.Forward(edge.PrimaryFace),
                        bestStart, bestEnd, bestExactCurve, out Curve2D.ICurve2D trimmedPrimary, out double primaryPCurveResidual))
                    {
                        replacementPrimary.Add(edge, trimmedPrimary);
                        trace?.Invoke("final primary pcurve interval trimmed residual=" + primaryPCurveResidual.ToString("G17"));
                    }
                    else
                    {
                        trace?.Invoke("final primary pcurve interval unavailable residual=" + primaryPCurveResidual.ToString("G17"));
                    }
                }
                if (edge.SecondaryFace != null && edge.Curve2D(edge.SecondaryFace) != null)
                {
                    if (TryGetFinalPrimaryPCurveInterval(edge, edge.SecondaryFace, edge.Curve2D(edge.SecondaryFace), edge.Forward(edge.SecondaryFace),
                        bestStart, bestEnd, bestExactCurve, out Curve2D.ICurve2D trimmedSecondary, out double secondaryPCurveResidual))
                    {
                        replacementSecondary.Add(edge, trimmedSecondary);
                        trace?.Invoke("final secondary pcurve interval trimmed residual=" + secondaryPCurveResidual.ToString("G17"));
                    }
                    else
                    {
                        trace?.Invoke("final secondary pcurve interval unavailable residual=" + secondaryPCurveResidual.ToString("G17"));
                    }
                }
                // The trimmed curve is always stored here. Both faces are marked for a boundary
                // rebuild, even when only the 3D curve changed.
                replacements.Add(edge, bestExactCurve);
                if (edge.PrimaryFace != null)
                {
                    affectedFaces.Add(edge.PrimaryFace);
                }
                if (edge.SecondaryFace != null)
                {
                    affectedFaces.Add(edge.SecondaryFace);
                }
                trace?.Invoke(
                    "final shared-edge interval trimmed curve=" + edge.Curve3D.GetType().Name +
                    " parameters=" + bestStart.ToString("G17") + "->" + bestEnd.ToString("G17") +
                    " oldEndpointError=" + startError.ToString("G17") + "/" + endError.ToString("G17") +
                    " oneSidedError=" + interiorStartError.ToString("G17") + "/" + interiorEndError.ToString("G17"));
            }

            // Nothing was replaced, so no face needs rebuilding. The out count and residual stay
            // zero.
            if (replacements.Count == 0)
            {
                return true;
            }
            // From here on the edges are modified. A later false return from the face rebuild
            // leaves these new curves in place.
            foreach (KeyValuePair<GeoObject.Edge, GeoObject.ICurve> item in replacements)
            {
                GeoObject.Edge edge = item.Key;
                edge.Curve3D = item.Value;
                if (replacementPrimary.TryGetValue(edge, out Curve2D.ICurve2D trimmed2D))
                {
                    // A new pcurve is installed with the edge's current Forward flag for that
                    // face. The pcurves were already oriented to that flag above.
                    edge.SetPrimary(edge.PrimaryFace, trimmed2D, edge.Forward(edge.PrimaryFace));
                }
                if (replacementSecondary.TryGetValue(edge, out Curve2D.ICurve2D trimmedSecondary))
                {
                    edge.SetSecondary(edge.SecondaryFace, trimmedSecondary, edge.Forward(edge.SecondaryFace));
                }
            }
            // Each affected face rebuilds its outline and then every hole from the updated edges.
            // The first failure ends the method with false.
            foreach (GeoObject.Face face in affectedFaces)
            {
                if (face?.Surface == null)
                {
                    return false;
                }
                if (!IxviToRebuildFaceBoundaryFromDescendingEdges(face, face.GetOutlineEdgesReference()))
                {
                    trace?.Invoke(
                        "final affected outline rebuild rejected face=" +
                        face.Surface.GetType().Name);
                    return false;
                }
                for (int hole = 0; hole < face.HoleCount; hole++)
                {
                    if (!IxviToRebuildFaceBoundaryFromDescendingEdges(face, face.GetHoleEdgesReference(hole)))
                    {
                        trace?.Invoke(
                            "final affected hole rebuild rejected face=" +
                            face.Surface.GetType().Name + " hole=" + hole.ToString());
                        return false;
                    }
                }
            }
            // The count is the number of edges with a new 3D curve. Edges kept unchanged are not
            // included.
            normalizedEdgeCount = replacements.Count;
            maximumResidual = accumulatedMaximumResidual;
            return true;

            // Returns the distance from the point to its projection onto the face's surface. A
            // missing surface, an exception or a non-finite distance gives positive infinity. It
            // feeds only the rejection diagnostics.
            double PointSurfaceResidual(GeoObject.Face face, GeoPoint point)
            {
                if (face?.Surface == null)
                {
                    return double.PositiveInfinity;
                }
                try
                {
                    GeoPoint2D uv = face.Surface.PositionOf(point);
                    GeoPoint onSurface = face.Surface.PointAt(uv);
                    double distance = onSurface | point;
                    return double.IsFinite(distance) ? distance : double.PositiveInfinity;
                }
                catch
                {
                    return double.PositiveInfinity;
                }
            }

            // Describes every edge incident to a vertex as one string joined with semicolons. Each
            // entry gives the hash code, curve type, role, face surface types and curve endpoints.
            // Any exception yields a fixed "unavailable" marker.
            string IncidentEdgeBrief(Vertex vertex)
            {
                if (vertex == null)
                {
                    return "vertex=null";
                }
                try
                {
                    IEnumerable<GeoObject.Edge> incidentEdges = vertex.AllEdges ?? Enumerable.Empty<GeoObject.Edge>();
                    return string.Join(";", incidentEdges
                        .Where(candidate => candidate != null)
                        .Select(candidate =>
                        {
                            // The role is v1 or v2 according to which end of the incident edge is
                            // this vertex object. It is "detached" when neither end is that
                            // object.
                            string role = ReferenceEquals(candidate.Vertex1, vertex) ? "v1" :
                                (ReferenceEquals(candidate.Vertex2, vertex) ? "v2" : "detached");
                            string curveEndpoints = "curve=unavailable";
                            try
                            {
                                curveEndpoints = "curve=" + candidate.Curve3D.StartPoint.ToString() +
                                    "->" + candidate.Curve3D.EndPoint.ToString();
                            }
                            catch
                            {
                            }
                            // Each part falls back to "null" when the curve or a face surface is
                            // missing. This lets one malformed incident edge still be listed next
                            // to the others.
                            return candidate.GetHashCode().ToString() + ":" +
                                (candidate.Curve3D?.GetType().Name ?? "null") + ":" + role + ":" +
                                (candidate.PrimaryFace?.Surface?.GetType().Name ?? "null") + "/" +
                                (candidate.SecondaryFace?.Surface?.GetType().Name ?? "null") + ":" + curveEndpoints;
                        }));
                }
                catch
                {
                    return "incident=unavailable";
                }
            }
        }
    }
}
