/*
 * Repairs and labels the faces of B-rep shells built by this class. Two repair passes swap edge
 * pcurves for ones that lift back onto the 3D edge curve more closely. One handles final projected
 * pcurves on any shell. The other re-derives pcurves on side faces of circular pipe shells. A
 * second group stores provenance and role marks in each face's UserData under fixed keys, which
 * other code reads back. The rest are trace switches read from environment variables, text
 * builders for trace lines, and helpers that build matching 3D/2D curve sets from sampled points
 * or find where a swept surface meets a cylinder.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization.Json;
using System.Runtime.Versioning;
using System.Text;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Re-projects each edge pcurve that is a ProjectedCurve and lifts too far from its 3D
        /// curve, then re-validates every face it touched. Returns false at the first face without
        /// a surface, failed projection, rejected candidate or invalid loop; pcurves set before
        /// that point are not undone. repairedCount counts replaced pcurves, and true with a count
        /// of 0 means nothing needed repair.
        /// </summary>
        private static bool IxviToTryRepairFinalProjectedPCurves(GeoObject.Shell shell, Action<string> trace, out int repairedCount)
        {
            // The count is set first so every early return hands back a defined value.
            repairedCount = 0;
            if (shell?.Faces == null)
            {
                return false;
            }

            // The extent starts at 1.0 and only grows, so small shells still get a tolerance floor
            // above pure rounding noise.
            double shellExtent = 1.0;
            try
            {
                // A failing or non-finite extent leaves 1.0 in place instead of stopping the
                // repair.
                BoundingCube shellBounds = shell.GetExtent(0.0);
                double size = shellBounds.Size;
                if (double.IsFinite(size))
                {
                    shellExtent = Math.Max(shellExtent, size);
                }
            }
            catch { }

            // The acceptance tolerance grows with model size: for a 200-unit shell the size term
            // is 200 * 1e-9 = 2e-7, and it is used whenever it exceeds eps * 100.
            double sameParameterResidualTolerance = Math.Max(Precision.eps * 100.0, shellExtent * 1e-9);
            // A replacement must meet this tighter floor (eps * 5 rather than eps * 100), so it is
            // kept only if it is clearly better than the level that triggered the repair.
            double repairedSameParameterResidualTolerance = Math.Max(Precision.eps * 5.0, shellExtent * 1e-9);

            // Measures the largest 3D gap between the pcurve lifted onto the face surface and the
            // edge's 3D curve. Any missing input or thrown exception gives positive infinity,
            // which always counts as a failure.
            double SameParameterResidual(GeoObject.Face face, Edge edge, Curve2D.ICurve2D curve)
            {
                if (face?.Surface == null || edge?.Curve3D == null || curve == null)
                {
                    return double.PositiveInfinity;
                }

                // On a reversed edge, t on the pcurve is compared with 1 - t on the 3D curve,
                // because the pcurve runs in the face's direction and the 3D curve runs in its
                // own.
                bool forward = edge.Forward(face);
                double residual = 0.0;
                try
                {
                    // i runs from 0 to 32 inclusive, so both endpoints and 31 interior points are
                    // compared.
                    const int samples = 32;
                    for (int i = 0; i <= samples; i++)
                    {
                        double t = (double)i / samples;
                        GeoPoint pOnSurface = face.Surface.PointAt(curve.PointAt(t));
                        GeoPoint pCurve = edge.Curve3D.PointAt(forward ? t : (1.0 - t));
                        residual = Math.Max(residual, pOnSurface | pCurve);
                    }
                }
                catch
                {
                    return double.PositiveInfinity;
                }
                return residual;
            }

            // A set, so a face with several repaired edges is refreshed and validated only once.
            var repairedFaces = new HashSet<GeoObject.Face>();

            foreach (GeoObject.Face face in shell.Faces)
            {
                // One face without a surface fails the whole shell, not just that face.
                if (face?.Surface == null)
                {
                    return false;
                }

                foreach (Edge edge in face.AllEdges)
                {
                    if (edge?.Curve3D == null)
                    {
                        continue;
                    }

                    Curve2D.ICurve2D current = edge.Curve2D(face);
                    // Only projected pcurve types are candidates. Analytic or other pcurves are
                    // never replaced here.
                    if (current is not ProjectedCurve && current is not InterpolatedDualSurfaceCurve.ProjectedCurve)
                    {
                        continue;
                    }

                    double residual = SameParameterResidual(face, edge, current);
                    // Pcurves already within tolerance stay untouched, so a sound shell passes
                    // with no changes.
                    if (residual <= sameParameterResidualTolerance)
                    {
                        continue;
                    }

                    Curve2D.ICurve2D projected;
                    double newResidual;
                    bool forward;
                    try
                    {
                        // A surface curve can give its own pcurve on this exact surface and
                        // domain. General projection is the fallback when it cannot.
                        if (edge.Curve3D is not GeoObject.SurfaceCurve surfaceCurve ||
                            !surfaceCurve.TryGetPCurveOnSurface(face.Surface, face.Domain, out projected))
                        {
                            projected = face.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                        }

                        if (projected == null)
                        {
                            return false;
                        }

                        forward = edge.Forward(face);
                        // Projection follows the 3D curve's direction, so on a reversed edge the
                        // result is flipped to run the way the face traverses the edge.
                        if (!forward)
                        {
                            projected.Reverse();
                        }

                        // Shifts the new pcurve by whole periods into the parameter range of the
                        // pcurve it replaces, so it joins its neighbours in the face loop instead
                        // of landing one period away.
                        GeoObject.SurfaceHelper.AdjustPeriodic(face.Surface, current.GetExtent(), projected);
                        newResidual = SameParameterResidual(face, edge, projected);
                    }
                    catch
                    {
                        return false;
                    }

                    // The first rejected candidate ends the whole repair with false. Its old and
                    // new residuals are traced in full G17 precision.
                    if (!double.IsFinite(newResidual) || newResidual > repairedSameParameterResidualTolerance)
                    {
                        trace?.Invoke("final projected pcurve repair rejected surface=" + face.Surface.GetType().Name + " curve=" + edge.Curve3D.GetType().Name + " old=" + residual.ToString("G17") + " new=" + newResidual.ToString("G17"));
                        return false;
                    }

                    // The edge stores separate pcurves for its two faces, so the new curve must go
                    // to the slot this face occupies. A face in neither slot is a broken link and
                    // fails the repair.
                    if (edge.PrimaryFace == face)
                    {
                        edge.SetPrimary(face, projected, forward);
                    }
                    else if (edge.SecondaryFace == face)
                    {
                        edge.SetSecondary(face, projected, forward);
                    }
                    else
                    {
                        return false;
                    }

                    repairedFaces.Add(face);
                    repairedCount++;
                    trace?.Invoke("final projected pcurve repaired surface=" + face.Surface.GetType().Name + " curve=" + edge.Curve3D.GetType().Name + " old=" + residual.ToString("G17") + " new=" + newResidual.ToString("G17"));
                }
            }

            foreach (GeoObject.Face face in repairedFaces)
            {
                // Cached vertices, tessellation memory and area all depend on the old pcurves, so
                // they are dropped before validation.
                face.ClearVertices();
                face.FreeCachedMemory();
                face.ForceAreaRecalc();
                // Validation uses the looser detection tolerance, so edges left untouched because
                // they were within that tolerance do not fail the strict loop check.
                if (!GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(face, sameParameterResidualTolerance, out string reason))
                {
                    trace?.Invoke("final projected pcurve repaired face invalid surface=" + face.Surface.GetType().Name + " reason=" + reason);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Routes a repair trace to one sink. If general operation tracing is on it wins, then the
        /// repair-only flag writes to stderr with a "[BRepRepair]" prefix, and otherwise the
        /// message goes to IxviToTraceUnion.
        /// </summary>
        private static void IxviToTraceBRepRepair(string message)
        {
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation(message);
            }
            else if (IxviToTraceBRepRepairEnabled)
            {
                string formatted = "[BRepRepair] " + message;
                try
                {
                    // A failing stderr write is swallowed, so tracing can never abort a repair.
                    Console.Error.WriteLine(formatted);
                }
                catch { }
            }
            else
            {
                IxviToTraceUnion(message);
            }
        }

        /// <summary>
        /// Read from the environment on every access, so a change to the variable takes effect
        /// without a restart. Only "1" or "true" in any letter case turns it on.
        /// </summary>
        private static bool IxviToTraceBRepRepairEnabled
        {
            get
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_REPAIR");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
        }

        private static bool IxviToTraceBRepEdgesEnabled
        {
            get
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_EDGES");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// True only for the six provenance and role keys written by the marking methods below. Any
        /// other UserData key gives false.
        /// </summary>
        private static bool IxviToShouldKeepBRepAuditKey(string key)
        {
            return key == IxviToBRepPartKey ||
                key == IxviToBRepSourceFaceKey ||
                key == IxviToBRepSourceSurfaceKey ||
                key == IxviToBRepSourceAreaKey ||
                key == IxviToBRepUnionBoundaryComplementKey ||
                key == IxviToBRepDifferenceToolBoundaryKey;
        }

        /// <summary>
        /// Copies provenance from sourceFace onto resultFace: owner identity, source face id,
        /// source surface type name and absolute area. Each write is in its own try, so one failing
        /// lookup does not block the others. Nothing is written if resultFace has no UserData.
        /// </summary>
        private static void IxviToMarkBRepFaceImage(GeoObject.Face resultFace, GeoObject.Face sourceFace)
        {
            if (resultFace == null || sourceFace == null || resultFace.UserData == null)
            {
                return;
            }

            try
            {
                if (sourceFace.Owner != null)
                {
                    // The part id is the owner's hash code, so faces from the same owner share a
                    // value only while that owner object exists.
                    resultFace.UserData[IxviToBRepPartKey] = sourceFace.Owner.GetHashCode();
                }
            }
            catch { }

            try
            {
                object sourceFaceId = sourceFace.UserData?.GetData(IxviToBRepSourceFaceKey);
                // An int id already on the source is carried forward, so a face keeps the id of
                // its first marked ancestor through a chain of operations. Otherwise the source's
                // own hash code becomes the id.
                resultFace.UserData[IxviToBRepSourceFaceKey] = sourceFaceId is int ? (int)sourceFaceId : sourceFace.GetHashCode();
            }
            catch { }

            try
            {
                resultFace.UserData[IxviToBRepSourceSurfaceKey] = sourceFace.Surface == null ? "<null>" : sourceFace.Surface.GetType().Name;
            }
            catch { }

            try
            {
                // The area is stored as an absolute value, so the orientation of the source face
                // does not change its sign.
                resultFace.UserData[IxviToBRepSourceAreaKey] = Math.Abs(sourceFace.Area.Area);
            }
            catch { }

            // The planar same-domain union mark is passed on along with the other provenance.
            if (IxviToIsPlanarSameDomainUnionFace(sourceFace))
            {
                IxviToMarkPlanarSameDomainUnionFace(resultFace);
            }
        }

        /// <summary>
        /// Sets a boolean marker. Faces with a null UserData are left unmarked.
        /// </summary>
        private static void IxviToMarkUnionBoundaryComplementFace(GeoObject.Face face)
        {
            if (face == null || face.UserData == null)
            {
                return;
            }

            try
            {
                face.UserData[IxviToBRepUnionBoundaryComplementKey] = true;
            }
            catch { }
        }

        /// <summary>
        /// Only the key's presence is checked, not its stored value. Contains is tried only when
        /// ContainsData throws, and false is returned if both throw.
        /// </summary>
        private static bool IxviToIsUnionBoundaryComplementFace(GeoObject.Face face)
        {
            if (face == null || face.UserData == null)
            {
                return false;
            }

            try
            {
                return face.UserData.ContainsData(IxviToBRepUnionBoundaryComplementKey);
            }
            catch
            {
            }

            try
            {
                return face.UserData.Contains(IxviToBRepUnionBoundaryComplementKey);
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Same pattern as the union marker, under the difference-tool key.
        /// </summary>
        private static void IxviToMarkDifferenceToolBoundaryFace(GeoObject.Face face)
        {
            if (face == null || face.UserData == null)
            {
                return;
            }

            try
            {
                face.UserData[IxviToBRepDifferenceToolBoundaryKey] = true;
            }
            catch { }
        }

        /// <summary>
        /// Checks for the key with ContainsData, then with Contains if that throws, and returns
        /// false if both throw.
        /// </summary>
        private static bool IxviToIsDifferenceToolBoundaryFace(GeoObject.Face face)
        {
            if (face == null || face.UserData == null)
            {
                return false;
            }

            try
            {
                return face.UserData.ContainsData(IxviToBRepDifferenceToolBoundaryKey);
            }
            catch
            {
            }

            try
            {
                return face.UserData.Contains(IxviToBRepDifferenceToolBoundaryKey);
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Marks each face as its own source, giving every face of an input shell a provenance id
        /// before the operation splits it. A face that already carries an int id keeps it.
        /// </summary>
        private static void IxviToMarkBRepShellFaces(GeoObject.Shell shell)
        {
            if (shell == null || shell.Faces == null)
            {
                return;
            }

            foreach (GeoObject.Face face in shell.Faces)
            {
                IxviToMarkBRepFaceImage(face, face);
            }
        }

        /// <summary>
        /// Same environment-variable rule as the other trace switches, read on each access.
        /// </summary>
        private static bool IxviToDisableSweptCylinderShortcut
        {
            get
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_DISABLE_SWEPT_CYLINDER_SHORTCUT");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// A shell counts as a circular pipe if it has the shell-level marker or any face has the
        /// pipe-side marker. A missing UserData throws inside the try and yields false.
        /// </summary>
        private static bool IxviToIsCircularPipeShell(GeoObject.Shell shell)
        {
            if (shell == null)
            {
                return false;
            }

            try
            {
                if (shell.UserData.ContainsData("RalveLin.MakePipe.CircularPipe"))
                {
                    return true;
                }

                GeoObject.Face[] faces = shell.Faces;
                if (faces == null)
                {
                    return false;
                }

                for (int i = 0; i < faces.Length; i++)
                {
                    if (faces[i] != null && faces[i].UserData.ContainsData("RalveLin.MakePipe.CircularPipeSide"))
                    {
                        return true;
                    }
                }
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Builds a trace label such as "GeneralSweptCurve pipeSide #hash" from surface type,
        /// pipe-side flag and object hash code.
        /// </summary>
        private static string IxviToDescribeBRepFace(GeoObject.Face face)
        {
            if (face == null)
            {
                return "<null>";
            }

            string surface = face.Surface == null ? "<null-surface>" : face.Surface.GetType().Name;
            string flags = string.Empty;
            try
            {
                if (face.UserData.ContainsData("RalveLin.MakePipe.CircularPipeSide")) flags += " pipeSide";
            }
            catch { }

            return surface + flags + " #" + face.GetHashCode();
        }

        /// <summary>
        /// Builds a trace label for an edge: curve type, intersection flag, hash code, then both
        /// vertex hashes and positions.
        /// </summary>
        private static string IxviToDescribeBRepEdge(Edge edge, GeoObject.Face face)
        {
            if (edge == null)
            {
                return "<null-edge>";
            }

            string curve = edge.Curve3D == null ? "<null-curve>" : edge.Curve3D.GetType().Name;
            string start = "?";
            string end = "?";
            string startPoint = string.Empty;
            string endPoint = string.Empty;
            try
            {
                // Given a face, vertices are listed in that face's traversal order. Without one,
                // the edge's stored Vertex1 and Vertex2 order is used.
                Vertex v1 = face == null ? edge.Vertex1 : edge.StartVertex(face);
                Vertex v2 = face == null ? edge.Vertex2 : edge.EndVertex(face);
                start = v1 == null ? "<null>" : v1.GetHashCode().ToString();
                end = v2 == null ? "<null>" : v2.GetHashCode().ToString();
                if (v1 != null) startPoint = " " + v1.Position.ToString();
                if (v2 != null) endPoint = " " + v2.Position.ToString();
            }
            catch { }

            string flags = string.Empty;
            try
            {
                if (edge.edgeInfo != null && edge.edgeInfo.isIntersection) flags += " intersection";
            }
            catch { }

            return curve + flags + " #" + edge.GetHashCode() + " " + start + startPoint + "->" + end + endPoint;
        }

        /// <summary>
        /// Joins the labels of every face on the edge with commas, or returns "&lt;no-faces&gt;"
        /// when none could be listed.
        /// </summary>
        private static string IxviToDescribeBRepEdgeFaces(Edge edge)
        {
            if (edge == null)
            {
                return "<null-edge>";
            }

            StringBuilder sb = new StringBuilder();
            try
            {
                foreach (GeoObject.Face face in edge.Faces)
                {
                    if (sb.Length > 0) sb.Append(",");
                    sb.Append(IxviToDescribeBRepFace(face));
                }
            }
            catch { }

            return sb.Length == 0 ? "<no-faces>" : sb.ToString();
        }

        /// <summary>
        /// Only BSpline2D curves are changed, and the change is made on a clone. If setting either
        /// endpoint throws, the untouched input is returned. Any other curve type comes back as the
        /// same instance.
        /// </summary>
        private static Curve2D.ICurve2D IxviToTryAdjustBSpline2DEndpoints(Curve2D.ICurve2D curve, GeoPoint2D startPoint, GeoPoint2D endPoint)
        {
            if (curve is not Curve2D.BSpline2D)
            {
                return curve;
            }

            Curve2D.ICurve2D candidate = curve.Clone();
            try
            {
                candidate.StartPoint = startPoint;
                candidate.EndPoint = endPoint;
                return candidate;
            }
            catch (Exception ex)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("skipped BSpline2D endpoint adjustment: " + ex.GetType().Name + " " + ex.Message);
                }
                return curve;
            }
        }

        /// <summary>
        /// Shifts coordinate by whole periods until it lies within half a period of reference in
        /// each periodic direction. Example: U period 6.283, reference x 0.2, coordinate x 6.0. The
        /// gap 5.8 exceeds 3.1415, so x becomes 6.0 - 6.283 = -0.283.
        /// </summary>
        private static GeoPoint2D IxviToAlignPeriodicCoordinate(GeoObject.ISurface surface, GeoPoint2D coordinate, GeoPoint2D reference)
        {
            if (surface == null)
            {
                return coordinate;
            }

            if (surface.IsUPeriodic)
            {
                double period = surface.UPeriod;
                // A zero, negative or non-finite period would make the loops below never end, so
                // such periods are skipped.
                if (period > 0.0 && double.IsFinite(period))
                {
                    while (coordinate.x - reference.x > period * 0.5) coordinate.x -= period;
                    while (reference.x - coordinate.x > period * 0.5) coordinate.x += period;
                }
            }

            if (surface.IsVPeriodic)
            {
                double period = surface.VPeriod;
                if (period > 0.0 && double.IsFinite(period))
                {
                    while (coordinate.y - reference.y > period * 0.5) coordinate.y -= period;
                    while (reference.y - coordinate.y > period * 0.5) coordinate.y += period;
                }
            }

            return coordinate;
        }

        /// <summary>
        /// Only traces the 3D gaps between the curve ends and the given vertices when operation
        /// tracing is on. The curves passed by reference are left as they are.
        /// </summary>
        private static void IxviToSynchronizeSweptCylinderEdgeEndpoints(GeoObject.Face face1, GeoObject.Face face2, bool face1Forward, Vertex startVertex, Vertex endVertex, ref GeoObject.ICurve curve3D, ref Curve2D.ICurve2D curveOnFace1, ref Curve2D.ICurve2D curveOnFace2)
        {
            if (IxviToTraceBRepOperationEnabled && curve3D != null && startVertex != null && endVertex != null)
            {
                try
                {
                    IxviToTraceBRepOperation("swept/cylinder endpoint geometry preserved startGap=" + (curve3D.StartPoint | startVertex.Position).ToString("R", System.Globalization.CultureInfo.InvariantCulture) + " endGap=" + (curve3D.EndPoint | endVertex.Position).ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                }
                catch { }
            }
        }

        /// <summary>
        /// A missing UserData throws inside the try and is reported as not a pipe side.
        /// </summary>
        private static bool IxviToIsCircularPipeSide(GeoObject.Face face)
        {
            if (face == null)
            {
                return false;
            }

            try
            {
                return face.UserData.ContainsData("RalveLin.MakePipe.CircularPipeSide");
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the largest of five 3D gaps between the lifted pcurve and the edge curve, at t =
        /// 0, 0.25, 0.5, 0.75 and 1. Failures give double.MaxValue, so callers comparing errors
        /// treat them as worst.
        /// </summary>
        private static double IxviToPcurveLiftError(GeoObject.Face face, Edge edge, Curve2D.ICurve2D pcurve)
        {
            if (face?.Surface == null || edge?.Curve3D == null || pcurve == null)
            {
                return double.MaxValue;
            }

            double error = 0.0;
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            try
            {
                GeoPoint pcurveStartLift = face.Surface.PointAt(pcurve.StartPoint);
                GeoPoint pcurveEndLift = face.Surface.PointAt(pcurve.EndPoint);
                double sameOrientationGap = (pcurveStartLift | edge.Curve3D.StartPoint) + (pcurveEndLift | edge.Curve3D.EndPoint);
                double reversedOrientationGap = (pcurveStartLift | edge.Curve3D.EndPoint) + (pcurveEndLift | edge.Curve3D.StartPoint);
                // The direction is guessed from the endpoints instead of the edge's face
                // orientation. The matching with the smaller summed end gap wins, and a tie counts
                // as the same direction.
                bool sameOrientation = sameOrientationGap <= reversedOrientationGap;
                for (int i = 0; i < samples.Length; i++)
                {
                    double t = samples[i];
                    GeoPoint lifted = face.Surface.PointAt(pcurve.PointAt(t));
                    GeoPoint expected = edge.Curve3D.PointAt(sameOrientation ? t : (1.0 - t));
                    error = Math.Max(error, lifted | expected);
                }
                return error;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// For circular pipe shells, recomputes the pcurves of each swept pipe-side face whose
        /// stored pcurves lift badly. The recomputed set is kept only if it is much better, and
        /// otherwise the stored pcurves are put back. Other faces and shells are not touched.
        /// </summary>
        private static void IxviToRepairLegacyCircularPipePCurves(GeoObject.Shell shell)
        {
            if (shell?.Faces == null || !IxviToIsCircularPipeShell(shell))
            {
                return;
            }

            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation("legacy circular-pipe pcurve repair begin faces=" + shell.Faces.Length.ToString());
            }

            foreach (GeoObject.Face face in shell.Faces)
            {
                if (!IxviToIsCircularPipeSide(face) || face.Surface is not GeneralSweptCurve)
                {
                    continue;
                }

                Edge[] edges = face.AllEdges;
                if (edges == null || edges.Length == 0)
                {
                    continue;
                }

                double scale = 1.0;
                double maxError = 0.0;
                // Holds clones of the current pcurves so a rejected recomputation can be rolled
                // back edge by edge.
                var repaired = new Dictionary<Edge, Curve2D.ICurve2D>();
                bool repairedReady = true;

                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    // Any null edge, missing 3D curve, foreign edge or seam edge (same face on
                    // both sides) skips the whole face. Its pcurves are not recomputed.
                    if (edge == null || edge.Curve3D == null || (edge.PrimaryFace != face && edge.SecondaryFace != face) || edge.PrimaryFace == edge.SecondaryFace)
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("legacy circular-pipe pcurve repair skipped face=" + IxviToDescribeBRepFace(face) + " edge=" + (edge == null ? "<null>" : edge.GetHashCode().ToString()) + " reason=" + (edge == null ? "null edge" : edge.Curve3D == null ? "null 3d curve" : edge.PrimaryFace == edge.SecondaryFace ? "seam edge" : "edge not attached to face"));
                        }
                        repairedReady = false;
                        break;
                    }

                    Curve2D.ICurve2D legacy = edge.Curve2D(face);
                    if (legacy == null)
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("legacy circular-pipe pcurve repair skipped face=" + IxviToDescribeBRepFace(face) + " edge=" + edge.GetHashCode().ToString() + " reason=null pcurve");
                        }
                        repairedReady = false;
                        break;
                    }
                    repaired[edge] = legacy.Clone();
                    maxError = Math.Max(maxError, IxviToPcurveLiftError(face, edge, legacy));
                    // The tolerance scales with the longest edge on the face, but never below a
                    // length of 1.0.
                    scale = Math.Max(scale, edge.Curve3D.Length);
                }

                if (!repairedReady)
                {
                    continue;
                }

                // Example: with the longest edge 500 long, the size term is 500 * 1e-7 = 5e-5, and
                // it is used when it exceeds eps * 1000.
                double tolerance = Math.Max(Precision.eps * 1000.0, scale * 1e-7);
                if (maxError <= tolerance)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("legacy circular-pipe pcurve repair not needed face=" + IxviToDescribeBRepFace(face) + " error=" + maxError.ToString("R", CultureInfo.InvariantCulture) + " tolerance=" + tolerance.ToString("R", CultureInfo.InvariantCulture));
                    }
                    continue;
                }

                double graphMaxError = 0.0;
                bool graphRepaired = false;
                try
                {
                    for (int i = 0; i < edges.Length; i++)
                    {
                        // RecalcCurve2D replaces the stored pcurve in place, so from here on the
                        // edges hold the new curves until a rollback.
                        edges[i].RecalcCurve2D(face);
                        graphMaxError = Math.Max(graphMaxError, IxviToPcurveLiftError(face, edges[i], edges[i].Curve2D(face)));
                    }
                }
                catch
                {
                    graphMaxError = double.MaxValue;
                }

                // Two conditions must both hold: the new error is within ten times the tolerance,
                // and it is below 1% of the old error. Example: old 0.02 with tolerance 5e-5 needs
                // a new error under 2e-4 (both limits agree here).
                graphRepaired = graphMaxError <= tolerance * 10.0 && graphMaxError < maxError * 0.01;
                if (!graphRepaired)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("legacy circular-pipe pcurve repair rejected face=" + IxviToDescribeBRepFace(face) + " error=" + maxError.ToString("R", CultureInfo.InvariantCulture) + "->" + graphMaxError.ToString("R", CultureInfo.InvariantCulture) + " tolerance=" + tolerance.ToString("R", CultureInfo.InvariantCulture));
                    }
                    // Rollback writes each clone back into the slot, primary or secondary, that
                    // belongs to this face.
                    foreach (KeyValuePair<Edge, Curve2D.ICurve2D> item in repaired)
                    {
                        if (item.Key.PrimaryFace == face)
                        {
                            item.Key.PrimaryCurve2D = item.Value;
                        }
                        else if (item.Key.SecondaryFace == face)
                        {
                            item.Key.SecondaryCurve2D = item.Value;
                        }
                    }
                    continue;
                }

                // Cached data built from the old pcurves is dropped only after the new ones are
                // accepted.
                face.FreeCachedMemory();
                face.ForceAreaRecalc();
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("repaired legacy circular-pipe pcurves face=" + IxviToDescribeBRepFace(face) + " error=" + maxError.ToString("R", CultureInfo.InvariantCulture) + "->" + graphMaxError.ToString("R", CultureInfo.InvariantCulture));
                }
            }
        }

        private static double IxviToClamp(double value, double min, double max)
        {
            if (value < min) return min;
            if (value > max) return max;
            return value;
        }

        /// <summary>
        /// Same period alignment as IxviToAlignPeriodicCoordinate, but it moves current toward
        /// previous and skips periods up to Precision.eps instead of checking for a null surface or
        /// non-finite period.
        /// </summary>
        private static GeoPoint2D IxviToAdjustPeriodicNear(GeoObject.ISurface surface, GeoPoint2D previous, GeoPoint2D current)
        {
            if (surface.IsUPeriodic)
            {
                double period = surface.UPeriod;
                if (period > Precision.eps)
                {
                    while (current.x - previous.x > 0.5 * period) current.x -= period;
                    while (previous.x - current.x > 0.5 * period) current.x += period;
                }
            }
            if (surface.IsVPeriodic)
            {
                double period = surface.VPeriod;
                if (period > Precision.eps)
                {
                    while (current.y - previous.y > 0.5 * period) current.y -= period;
                    while (previous.y - current.y > 0.5 * period) current.y += period;
                }
            }
            return current;
        }

        /// <summary>
        /// Two points give a line. More go through a B-spline of degree min(3, n - 1), so 3 points
        /// give degree 2. If that fails, a polyline is used, and a line from first to last point is
        /// the last fallback. Fewer than two points give null.
        /// </summary>
        private static GeoObject.ICurve IxviToMakeCurve3D(IList<GeoPoint> points)
        {
            if (points == null || points.Count < 2)
            {
                return null;
            }
            GeoPoint[] pts = points.ToArray();
            if (pts.Length == 2)
            {
                return GeoObject.Line.TwoPoints(pts[0], pts[1]);
            }
            try
            {
                GeoObject.BSpline bs = GeoObject.BSpline.Construct();
                if (bs.ThroughPoints(pts, Math.Min(3, pts.Length - 1), false, null))
                {
                    return bs;
                }
            }
            catch
            {
            }
            try
            {
                GeoObject.Polyline poly = GeoObject.Polyline.Construct();
                poly.SetPoints(pts, false);
                return poly;
            }
            catch
            {
                return GeoObject.Line.TwoPoints(pts[0], pts[pts.Length - 1]);
            }
        }

        /// <summary>
        /// Same fallback order as the 3D builder: line, then B-spline of degree min(3, n - 1), then
        /// polyline, then a line from the first to the last point.
        /// </summary>
        private static Curve2D.ICurve2D IxviToMakeCurve2D(IList<GeoPoint2D> points)
        {
            if (points == null || points.Count < 2)
            {
                return null;
            }
            GeoPoint2D[] pts = points.ToArray();
            if (pts.Length == 2)
            {
                return new Curve2D.Line2D(pts[0], pts[1]);
            }
            try
            {
                return new Curve2D.BSpline2D(pts, Math.Min(3, pts.Length - 1), false);
            }
            catch
            {
            }
            try
            {
                Curve2D.Polyline2D poly = Curve2D.Polyline2D.MakePolyline2D(pts);
                if (poly != null)
                {
                    return poly;
                }
            }
            catch
            {
            }
            return new Curve2D.Line2D(pts[0], pts[pts.Length - 1]);
        }

        /// <summary>
        /// Chord-length parameters scaled to [0, 1]. Example: points (0,0,0), (3,0,0), (3,4,0) have
        /// legs 3 and 4 with total 7, giving 0, 3/7 = 0.4286, 1.
        /// </summary>
        private static double[] IxviToMakeSharedCurveParameters(IList<GeoPoint> points)
        {
            if (points == null || points.Count < 2)
            {
                return null;
            }

            double[] parameters = new double[points.Count];
            double total = 0.0;
            for (int i = 1; i < points.Count; i++)
            {
                total += points[i - 1] | points[i];
                parameters[i] = total;
            }

            // When all points coincide, spacing is uniform, which avoids dividing by a near-zero
            // total.
            if (total <= Precision.eps)
            {
                for (int i = 1; i < points.Count; i++)
                {
                    parameters[i] = (double)i / (points.Count - 1);
                }
            }
            else
            {
                for (int i = 1; i < points.Count; i++)
                {
                    parameters[i] /= total;
                }
            }

            // The ends are pinned exactly to 0 and 1 so rounding in the division cannot leave the
            // last parameter slightly off 1.
            parameters[0] = 0.0;
            parameters[parameters.Length - 1] = 1.0;
            return parameters;
        }

        /// <summary>
        /// Builds a 3D curve and two pcurves that share one parameterization. The three point lists
        /// must correspond index by index, and each curve passes its i-th point at the same
        /// parameter. On any failure all three outputs are null and the result is false.
        /// </summary>
        private static bool IxviToMakeSameParameterCurves(IList<GeoPoint> points3D, IList<GeoPoint2D> pointsOnFirst, IList<GeoPoint2D> pointsOnSecond,
            out GeoObject.ICurve curve3D, out Curve2D.ICurve2D curveOnFirst, out Curve2D.ICurve2D curveOnSecond)
        {
            curve3D = null;
            curveOnFirst = null;
            curveOnSecond = null;
            if (points3D == null || pointsOnFirst == null || pointsOnSecond == null ||
                points3D.Count < 2 || pointsOnFirst.Count != points3D.Count || pointsOnSecond.Count != points3D.Count)
            {
                return false;
            }
            if (points3D.Count == 2)
            {
                curve3D = GeoObject.Line.TwoPoints(points3D[0], points3D[1]);
                curveOnFirst = new Curve2D.Line2D(pointsOnFirst[0], pointsOnFirst[1]);
                curveOnSecond = new Curve2D.Line2D(pointsOnSecond[0], pointsOnSecond[1]);
                return true;
            }
            try
            {
                double[] parameters = IxviToMakeSharedCurveParameters(points3D);

                // The same degree and parameter array are used for all three curves, which is what
                // keeps them in step at every t.
                int degree = Math.Min(3, points3D.Count - 1);
                GeoObject.BSpline bs = GeoObject.BSpline.Construct();
                if (!bs.ThroughPoints(points3D.ToArray(), degree, false, parameters))
                {
                    return false;
                }

                curve3D = bs;
                curveOnFirst = new Curve2D.BSpline2D(pointsOnFirst.ToArray(), parameters, degree);
                curveOnSecond = new Curve2D.BSpline2D(pointsOnSecond.ToArray(), parameters, degree);
                return true;
            }
            catch
            {
                curve3D = null;
                curveOnFirst = null;
                curveOnSecond = null;
                return false;
            }
        }

        /// <summary>
        /// Builds the shared 3D curve and the pcurves for an edge between a swept face and a
        /// cylinder face from matched samples. With two samples, straight 2D segments are used and
        /// the 3D curve is the cylinder segment lifted as a SurfaceCurve. Otherwise an
        /// InterpolatedDualSurfaceCurve supplies all three.
        /// </summary>
        private static bool IxviToMakeSweptCylinderDualCurves(GeoObject.Face sweptFace, GeoObject.Face cylinderFace, IList<GeoPoint> points3D,
            IList<GeoPoint2D> pointsOnSwept, IList<GeoPoint2D> pointsOnCylinder,
            out GeoObject.ICurve curve3D, out Curve2D.ICurve2D curveOnSwept, out Curve2D.ICurve2D curveOnCylinder)
        {
            curve3D = null;
            curveOnSwept = null;
            curveOnCylinder = null;
            if (sweptFace?.Surface == null || cylinderFace?.Surface == null ||
                points3D == null || pointsOnSwept == null || pointsOnCylinder == null ||
                points3D.Count < 2 || pointsOnSwept.Count != points3D.Count || pointsOnCylinder.Count != points3D.Count)
            {
                return false;
            }

            try
            {
                if (points3D.Count == 2)
                {
                    curveOnSwept = new Curve2D.Line2D(pointsOnSwept[0], pointsOnSwept[1]);
                    curveOnCylinder = new Curve2D.Line2D(pointsOnCylinder[0], pointsOnCylinder[1]);
                    // The 3D curve gets a clone, so later changes to the returned cylinder pcurve
                    // do not alter the 3D geometry.
                    curve3D = new GeoObject.SurfaceCurve(cylinderFace.Surface, curveOnCylinder.Clone());
                    return true;
                }

                // Each face's area extent bounds the parameter region of its surface in the dual
                // curve.
                var dual = new InterpolatedDualSurfaceCurve(sweptFace.Surface, sweptFace.Area.GetExtent(), cylinderFace.Surface, cylinderFace.Area.GetExtent(), points3D.ToList(), pointsOnSwept.ToList(), pointsOnCylinder.ToList(), true);
                curve3D = dual;
                curveOnSwept = dual.CurveOnSurface1;
                curveOnCylinder = dual.CurveOnSurface2;
                return curve3D != null && curveOnSwept != null && curveOnCylinder != null;
            }
            catch
            {
                curve3D = null;
                curveOnSwept = null;
                curveOnCylinder = null;
                return false;
            }
        }

        /// <summary>
        /// Start and end are set in separate try blocks, so a curve that rejects one end still gets
        /// the other. Failures are silent.
        /// </summary>
        private static void IxviToForceCurveEndPoints(GeoObject.ICurve curve, GeoPoint startPoint, GeoPoint endPoint)
        {
            if (curve == null)
            {
                return;
            }
            try
            {
                curve.StartPoint = startPoint;
            }
            catch
            {
            }
            try
            {
                curve.EndPoint = endPoint;
            }
            catch
            {
            }
        }

        private static void IxviToForceCurveEndPoints(Curve2D.ICurve2D curve, GeoPoint2D startPoint, GeoPoint2D endPoint)
        {
            if (curve == null)
            {
                return;
            }
            try
            {
                curve.StartPoint = startPoint;
            }
            catch
            {
            }
            try
            {
                curve.EndPoint = endPoint;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Signed distance of the point from the cylinder's surface: perpendicular distance to the
        /// axis minus the radius. It is positive outside and negative inside, which gives the sign
        /// change used for root search.
        /// </summary>
        private static double IxviToCylinderRadiusError(GeoObject.ICylinder cylinder, GeoPoint point)
        {
            Axis axis = cylinder.Axis;
            GeoVector axisDirection = axis.Direction;
            axisDirection.NormIfNotNull();
            GeoVector delta = point - axis.Location;
            // Removes the axial part of the offset, leaving only its component perpendicular to
            // the axis.
            GeoVector radial = delta - delta * axisDirection * axisDirection;
            return radial.Length - cylinder.Radius;
        }

        /// <summary>
        /// Example: radius 50 gives max(eps * 0.01, 50 * 1e-10) = 5e-9. Radii below 1 use 1, so the
        /// tolerance never goes below 1e-10 or eps * 0.01.
        /// </summary>
        private static double IxviToSweptCylinderRootTolerance(GeoObject.ICylinder cylinder)
        {
            return Math.Max(Precision.eps * 0.01, Math.Max(cylinder == null ? 1.0 : Math.Abs(cylinder.Radius), 1.0) * 1e-10);
        }

        /// <summary>
        /// Finds u in [uMin, uMax] where the swept surface point at (u, v) lies on the cylinder. It
        /// scans 48 equal steps for a sign change and bisects the first one found. With no sign
        /// change it falls back to the closest sample, which is accepted only within max(100 *
        /// precision, radius * 1e-5).
        /// </summary>
        private static bool IxviToSolvePipeCylinderU(GeneralSweptCurve swept, GeoObject.ICylinder cylinder, double v, double initialU, double uMin, double uMax, double precision,
            out double u)
        {
            u = IxviToClamp(initialU, uMin, uMax);
            double bestU = uMin;
            double best = double.MaxValue;
            double previousU = uMin;
            // The scan starts at uMin, so that endpoint is the first best candidate.
            GeoPoint previousSurfacePoint = swept.PointAt(new GeoPoint2D(previousU, v));
            double previous = IxviToCylinderRadiusError(cylinder, previousSurfacePoint);
            best = Math.Abs(previous);

            const int samples = 48;
            for (int i = 1; i <= samples; i++)
            {
                double currentU = uMin + (uMax - uMin) * (double)i / samples;
                GeoPoint surfacePoint = swept.PointAt(new GeoPoint2D(currentU, v));
                double current = IxviToCylinderRadiusError(cylinder, surfacePoint);
                double currentAbs = Math.Abs(current);
                if (currentAbs < best)
                {
                    best = currentAbs;
                    bestU = currentU;
                }

                // A zero at either end of the step counts as a bracket, so exact hits are found
                // without a sign change.
                if (previous == 0.0 || current == 0.0 || previous * current < 0.0)
                {
                    double a = previousU;
                    double b = currentU;
                    double fa = previous;
                    // Up to 48 halvings. Example: on a step of 0.1 the final interval is 0.1 /
                    // 2^48, well below any practical tolerance.
                    for (int j = 0; j < 48; j++)
                    {
                        double mid = 0.5 * (a + b);
                        double fm = IxviToCylinderRadiusError(cylinder, swept.PointAt(new GeoPoint2D(mid, v)));
                        if (Math.Abs(fm) < IxviToSweptCylinderRootTolerance(cylinder))
                        {
                            u = mid;
                            return true;
                        }
                        // Keeps the half whose ends still differ in sign. fa is updated only when
                        // the lower end moves.
                        if (fa * fm <= 0.0)
                        {
                            b = mid;
                        }
                        else
                        {
                            a = mid;
                            fa = fm;
                        }
                    }
                    // A bracket is taken as success even if no midpoint reached the root
                    // tolerance. The midpoint of the final interval is returned.
                    u = 0.5 * (a + b);
                    return true;
                }

                previousU = currentU;
                previous = current;
            }

            u = bestU;
            return best < Math.Max(100.0 * precision, cylinder.Radius * 1e-5);
        }

        /// <summary>
        /// Adds root unless an existing entry lies within tolerance, so near-duplicate roots from
        /// neighbouring brackets are merged. Each call scans the whole list.
        /// </summary>
        private static void IxviToAddUniqueRoot(List<double> roots, double root, double tolerance)
        {
            for (int i = 0; i < roots.Count; i++)
            {
                if (Math.Abs(roots[i] - root) <= tolerance)
                {
                    return;
                }
            }
            roots.Add(root);
        }
    }
}
