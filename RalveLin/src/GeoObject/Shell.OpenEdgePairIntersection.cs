/*
 * Decides whether two open (unshared) boundary edges of different faces should be joined, and
 * performs the join. Closeness is measured by evaluating each edge's pcurve on its face surface
 * and, as a second test, by sampling the 3D curves. A pair can be replaced in two ways: by a
 * shared surface-intersection edge swapped into both faces with rollback on failure, or by
 * splitting both faces' boundary loops at a section edge. The two intersection entry points share
 * the static rejected-pair cache `thickIntersectionRejectedPairs` and the attempt counter
 * `thickIntersectionEdgeAttempts`. Both follow one order: cache check, distance check, budget,
 * edge creation, orientation, validation, reference swap, validation, then disconnecting the old
 * edges. Trace helpers write diagnostics only when their environment or trace switches are on.
 */
using Microsoft.Win32;

using RalveLin.Actions;
using RalveLin.Curve2D;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Zusammenhängende Fläche aus verschiedenen Shell- Surfaces
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable,
        Attribute.IColorDef, Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Writes only when IXVITO_TRACE_SHELL_IDENTITY is "1" or "true" in any letter case. Any
        /// exception is swallowed, because tracing must never change the result.
        /// </summary>
        private static void TraceConnectFacesState(string stage, Face[] faces)
        {
            try
            {
                string trace = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_IDENTITY");
                if (trace != "1" && !string.Equals(trace, "true", StringComparison.OrdinalIgnoreCase))
                    return;
                Console.Error.WriteLine("[ConnectFaces.Identity] " + stage);
                if (faces == null)
                    return;
                // Seven fixed parameters, both ends included and denser near them, so traces from
                // different runs sample the same points and can be compared line by line.
                double[] parameters = new double[] { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
                for (int i = 0; i < faces.Length; i++)
                {
                    Face face = faces[i];
                    if (face == null)
                        continue;
                    Console.Error.WriteLine("[ConnectFaces.Identity] face=" + i.ToString() +
                        " hash=" + face.GetHashCode().ToString() +
                        " area=" + Math.Abs(face.Area.Area).ToString("R"));
                    Edge[] edges = face.OutlineEdges;
                    for (int j = 0; j < edges.Length; j++)
                    {
                        ICurve2D pcurve = null;
                        // Curve2D can throw, or return null, when the edge is not bound to this
                        // face; such edges are skipped instead of ending the whole trace.
                        try { pcurve = edges[j]?.Curve2D(face); } catch { }
                        if (pcurve == null)
                            continue;
                        string samples = string.Empty;
                        for (int p = 0; p < parameters.Length; p++)
                        {
                            GeoPoint2D pp = pcurve.PointAt(parameters[p]);
                            if (p > 0)
                                samples += ";";
                            samples += pp.x.ToString("G17") + "," + pp.y.ToString("G17");
                        }
                        Console.Error.WriteLine("[ConnectFaces.Identity]   edge=" + j.ToString() +
                            " hash=" + edges[j].GetHashCode().ToString() +
                            " pcurve=" + pcurve.GetType().Name +
                            " samples=" + samples);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Three tests in order. If both edges have a usable pcurve context, the pair is accepted
        /// when the sampled model-space pcurve distance is within pcurveTolerance. Otherwise it is
        /// accepted when the 3D curves coincide within that same tolerance. If the pcurve distance
        /// can be measured and both tests fail, the pair is rejected. The single-midpoint 3D test
        /// at the end is used only when no pcurve distance can be computed at all.
        /// </summary>
        private static bool OpenEdgesAreConnectionCandidates(
            Edge first,
            Edge second,
            double precision)
        {
            if (first == null || second == null)
                return false;

            double pcurveDistance;
            if (TryOpenEdgePcurveDistance(first, second, out pcurveDistance))
            {
                // The 0.002 floor stops this test from getting stricter than 0.002 when precision
                // is small. Example: with precision 1e-4, and Precision.eps*1000 below 0.002, the
                // tolerance is 0.002.
                double pcurveTolerance = Math.Max(Math.Max(precision, Precision.eps * 1000.0), 0.002);
                if (pcurveDistance <= pcurveTolerance)
                    return true;

                double curveDistance;
                // Pcurves can disagree while the 3D curves still match, for example when one
                // pcurve is stale. Such pairs are still accepted, and the trace text notes that
                // the pcurves will be rebuilt.
                if (OpenEdge3DCurvesCoincident(first, second, pcurveTolerance, out curveDistance))
                {
                    TraceOpenEdgePcurveDistanceCandidate("ConnectFaces", first, second, pcurveDistance, pcurveTolerance, true, curveDistance);
                    TraceThick("ConnectFaces pcurve-distant but 3d-coincident; trying pcurve rebuild pcurveDistance=" +
                        pcurveDistance.ToString("R") + " curveDistance=" + curveDistance.ToString("R"));
                    return true;
                }

                TraceOpenEdgePcurveDistanceCandidate("ConnectFaces", first, second, pcurveDistance, pcurveTolerance, false, double.PositiveInfinity);
                TraceThick("ConnectFaces skipped pcurve-distant edge pair distance=" +
                    pcurveDistance.ToString("R") + " tol=" + pcurveTolerance.ToString("R"));
                return false;
            }

            // Fallback test: distance from the whole first curve to the midpoint of the second. It
            // uses a strict less-than against the raw precision and only that one sample.
            return first.Curve3D != null &&
                   second.Curve3D != null &&
                   first.Curve3D.DistanceTo(second.Curve3D.PointAt(0.5)) < precision;
        }

        /// <summary>
        /// Returns the caller's explicit tolerance, raised to the pcurve tolerance only when the
        /// measured pcurve distance exceeds that tolerance. That is the case where
        /// OpenEdgesAreConnectionCandidates accepted the pair through 3D coincidence. Example:
        /// explicit 1e-5, pcurve tolerance 0.002, pcurve distance 0.01 gives 0.002. If no pcurve
        /// distance can be computed, the explicit value is returned unchanged.
        /// </summary>
        private static double ReplacementToleranceForCoincidentOpenEdges(
            Edge first,
            Edge second,
            double precision,
            double explicitReplacementTolerance)
        {
            double tolerance = explicitReplacementTolerance;
            double pcurveTolerance = Math.Max(Math.Max(precision, Precision.eps * 1000.0), 0.002);
            double pcurveDistance;
            if (TryOpenEdgePcurveDistance(first, second, out pcurveDistance) &&
                pcurveDistance > pcurveTolerance)
                tolerance = Math.Max(tolerance, pcurveTolerance);
            return tolerance;
        }

        /// <summary>
        /// Picks the direction of the second curve from its endpoints, then checks nine matched
        /// samples. At each sample it takes the largest of the direct point gap and both
        /// point-to-curve distances. The direct gap is included, so the curves must agree in
        /// parametrization as well as in shape. maxDistance holds the largest value seen when the
        /// method returns.
        /// </summary>
        private static bool OpenEdge3DCurvesCoincident(
            Edge first,
            Edge second,
            double tolerance,
            out double maxDistance)
        {
            // Set before any early return, so a false result without sampling reports infinity.
            maxDistance = double.PositiveInfinity;
            if (first?.Curve3D == null || second?.Curve3D == null)
                return false;

            // Floor of 1e-6, so a zero or tiny tolerance cannot make the test impossible to pass.
            double tol = Math.Max(Math.Max(tolerance, Precision.eps * 1000.0), 1.0e-06);
            try
            {
                double forward = first.Curve3D.StartPoint | second.Curve3D.StartPoint;
                forward += first.Curve3D.EndPoint | second.Curve3D.EndPoint;
                double reverse = first.Curve3D.StartPoint | second.Curve3D.EndPoint;
                reverse += first.Curve3D.EndPoint | second.Curve3D.StartPoint;
                // The second curve is reversed only when the reversed endpoint sum is smaller by
                // more than Precision.eps, so ties keep the same direction.
                bool reverseSecond = reverse + Precision.eps < forward;
                double directionDistance = Math.Min(forward, reverse);
                // The sum holds two endpoint gaps, each allowed up to tol, hence the limit of
                // 2*tol before any sampling.
                if (directionDistance > tol * 2.0)
                    return false;

                double[] samples = new double[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 };
                maxDistance = 0.0;
                for (int i = 0; i < samples.Length; i++)
                {
                    double parameter = samples[i];
                    double secondParameter = reverseSecond ? 1.0 - parameter : parameter;
                    GeoPoint p1 = first.Curve3D.PointAt(parameter);
                    GeoPoint p2 = second.Curve3D.PointAt(secondParameter);
                    double direct = p1 | p2;
                    double projectedOnSecond = second.Curve3D.DistanceTo(p1);
                    double projectedOnFirst = first.Curve3D.DistanceTo(p2);
                    maxDistance = Math.Max(maxDistance, Math.Max(direct, Math.Max(projectedOnSecond, projectedOnFirst)));
                    // Exits at the first sample over tol, so maxDistance then covers only the
                    // samples checked so far.
                    if (maxDistance > tol)
                        return false;
                }
                return true;
            }
            catch
            {
                maxDistance = double.PositiveInfinity;
                return false;
            }
        }

        /// <summary>
        /// Evaluates each edge's pcurve on the surface of its own face and returns the smaller of
        /// the two orientation maxima. Example: same=0.5, reversed=0.001 gives 0.001. Returns false
        /// when either edge lacks a pcurve context or both orientations failed and gave infinity.
        /// </summary>
        private static bool TryOpenEdgePcurveDistance(
            Edge first,
            Edge second,
            out double bestDistance)
        {
            bestDistance = double.PositiveInfinity;
            Face firstFace;
            ICurve2D firstCurve;
            Face secondFace;
            ICurve2D secondCurve;
            if (!TryGetFacePcurveSampleContext(first, out firstFace, out firstCurve) ||
                !TryGetFacePcurveSampleContext(second, out secondFace, out secondCurve))
                return false;

            double same = MaxPcurveModelDistance(firstFace, firstCurve, secondFace, secondCurve, false);
            double reversed = MaxPcurveModelDistance(firstFace, firstCurve, secondFace, secondCurve, true);
            bestDistance = Math.Min(same, reversed);
            return !double.IsNaN(bestDistance) && !double.IsInfinity(bestDistance);
        }

        private static bool TryGetFacePcurveSampleContext(
            Edge edge,
            out Face face,
            out ICurve2D curve)
        {
            face = null;
            curve = null;
            if (edge == null)
                return false;
            // The primary face is preferred and the secondary face is used only when the primary
            // is null; the edge is not checked for being open.
            face = edge.PrimaryFace ?? edge.SecondaryFace;
            if (face?.Surface == null)
                return false;
            try
            {
                curve = edge.Curve2D(face);
                return curve != null;
            }
            catch
            {
                curve = null;
                return false;
            }
        }

        /// <summary>
        /// Five samples at normalized pcurve parameters, mapped into model space through each
        /// face's surface. An exception at any sample returns infinity for this whole orientation
        /// instead of skipping the sample.
        /// </summary>
        private static double MaxPcurveModelDistance(
            Face firstFace,
            ICurve2D firstCurve,
            Face secondFace,
            ICurve2D secondCurve,
            bool reverseSecond)
        {
            double maxDistance = 0.0;
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int i = 0; i < samples.Length; i++)
            {
                try
                {
                    double t = samples[i];
                    GeoPoint p1 = firstFace.Surface.PointAt(firstCurve.PointAt(t));
                    GeoPoint p2 = secondFace.Surface.PointAt(secondCurve.PointAt(reverseSecond ? 1.0 - t : t));
                    double d = p1 | p2;
                    if (d > maxDistance)
                        maxDistance = d;
                }
                catch
                {
                    return double.PositiveInfinity;
                }
            }
            return maxDistance;
        }

        /// <summary>
        /// Does nothing unless thick open-edge tracing is enabled; a failure while tracing is
        /// logged instead of thrown.
        /// </summary>
        private static void TraceOpenEdgePcurveDistanceCandidate(
            string context,
            Edge first,
            Edge second,
            double pcurveDistance,
            double tolerance,
            bool threeDCoincident,
            double curveDistance)
        {
            if (!TraceThickOpenEdgesEnabled())
                return;
            try
            {
                TraceThick(context + " pcurve candidate distance=" + pcurveDistance.ToString("R") +
                    " tolerance=" + tolerance.ToString("R") +
                    " threeD=" + threeDCoincident.ToString() +
                    " curveDistance=" + curveDistance.ToString("R"));
                TraceOpenEdgePcurveSelfState(context + " first", first);
                TraceOpenEdgePcurveSelfState(context + " second", second);
            }
            catch (Exception ex)
            {
                TraceThick(context + " pcurve candidate trace failed=" + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Reports only edges that look suspect: an offset surface, a projected pcurve type, or a
        /// pcurve-to-curve or endpoint-to-vertex gap above Precision.eps*1000. A missing pcurve
        /// makes both gaps infinite, so such an edge is always reported.
        /// </summary>
        private static void TraceOffsetFacePcurveSelfState(string context, Face face)
        {
            if (!TraceThickOpenEdgesEnabled() || face == null)
                return;
            try
            {
                Edge[] edges = face.AllEdges;
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge edge = edges[i];
                    ICurve2D pcurve = null;
                    try
                    {
                        pcurve = edge.Curve2D(face);
                    }
                    catch
                    {
                        pcurve = null;
                    }
                    double distance = MaxPcurveToCurve3DDistance(edge, face, pcurve);
                    double endpointGap = MaxPcurveEndpointToVertexGap(edge, face, pcurve);
                    bool interesting = face.Surface is OffsetSurface ||
                        pcurve is ProjectedCurve ||
                        pcurve is InterpolatedDualSurfaceCurve.ProjectedCurve ||
                        distance > Precision.eps * 1000.0 ||
                        endpointGap > Precision.eps * 1000.0;
                    if (!interesting)
                        continue;
                    TraceThick(context + " edge[" + i.ToString() +
                        "] face=" + (face.Surface?.GetType().Name ?? "null") +
                        " curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
                        " pcurve=" + (pcurve?.GetType().Name ?? "null") +
                        " forward=" + edge.Forward(face).ToString() +
                        " pcurveToCurve=" + distance.ToString("R") +
                        " pcurveEndpointToVertex=" + endpointGap.ToString("R"));
                }
            }
            catch (Exception ex)
            {
                TraceThick(context + " trace failed=" + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Traces every face in the array with its index in the context text; null faces are
        /// skipped inside the per-face method.
        /// </summary>
        private static void TraceFacesPcurveSelfState(string context, Face[] faces)
        {
            if (!TraceThickOpenEdgesEnabled() || faces == null)
                return;
            for (int i = 0; i < faces.Length; i++)
                TraceOffsetFacePcurveSelfState(context + " face[" + i.ToString() + "]", faces[i]);
        }

        /// <summary>
        /// Has no enable check of its own; in this file it is only called from
        /// TraceOpenEdgePcurveDistanceCandidate after that method's check.
        /// </summary>
        private static void TraceOpenEdgePcurveSelfState(string context, Edge edge)
        {
            if (edge == null)
            {
                TraceThick(context + " edge=null");
                return;
            }
            Face face = edge.PrimaryFace ?? edge.SecondaryFace;
            ICurve2D pcurve = null;
            try
            {
                pcurve = face == null ? null : edge.Curve2D(face);
            }
            catch
            {
                pcurve = null;
            }
            double pcurveToCurve3D = MaxPcurveToCurve3DDistance(edge, face, pcurve);
            double pcurveEndpointToVertex = MaxPcurveEndpointToVertexGap(edge, face, pcurve);
            GeoPoint curveStart = edge.Curve3D != null ? edge.Curve3D.StartPoint : GeoPoint.Origin;
            GeoPoint curveEnd = edge.Curve3D != null ? edge.Curve3D.EndPoint : GeoPoint.Origin;
            TraceThick(context +
                " face=" + (face?.Surface?.GetType().Name ?? "null") +
                " curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
                " pcurve=" + (pcurve?.GetType().Name ?? "null") +
                " forward=" + (face == null ? "?" : edge.Forward(face).ToString()) +
                " pcurveToCurve=" + pcurveToCurve3D.ToString("R") +
                " pcurveEndpointToVertex=" + pcurveEndpointToVertex.ToString("R") +
                " start=" + curveStart.x.ToString("R") + "," + curveStart.y.ToString("R") + "," + curveStart.z.ToString("R") +
                " end=" + curveEnd.x.ToString("R") + "," + curveEnd.y.ToString("R") + "," + curveEnd.z.ToString("R"));
        }

        /// <summary>
        /// Compares the pcurve evaluated on the surface with the 3D curve at the same normalized
        /// parameter. The 3D parameter is mirrored when the edge runs backward on this face: with
        /// forward false, parameter 0.25 is compared with the 3D point at 0.75. Missing inputs or
        /// any exception give infinity.
        /// </summary>
        private static double MaxPcurveToCurve3DDistance(Edge edge, Face face, ICurve2D pcurve)
        {
            if (edge?.Curve3D == null || face?.Surface == null || pcurve == null)
                return double.PositiveInfinity;
            double maxDistance = 0.0;
            bool forward = edge.Forward(face);
            double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            try
            {
                for (int i = 0; i < samples.Length; i++)
                {
                    double parameter = samples[i];
                    GeoPoint p1 = face.Surface.PointAt(pcurve.PointAt(parameter));
                    GeoPoint p2 = edge.Curve3D.PointAt(forward ? parameter : 1.0 - parameter);
                    maxDistance = Math.Max(maxDistance, p1 | p2);
                }
            }
            catch
            {
                return double.PositiveInfinity;
            }
            return maxDistance;
        }

        /// <summary>
        /// Largest gap between the surface points at the pcurve's ends and the face-oriented start
        /// and end vertices. A missing vertex or any exception gives infinity.
        /// </summary>
        private static double MaxPcurveEndpointToVertexGap(Edge edge, Face face, ICurve2D pcurve)
        {
            if (edge == null || face?.Surface == null || pcurve == null)
                return double.PositiveInfinity;
            try
            {
                Vertex start = edge.StartVertex(face);
                Vertex end = edge.EndVertex(face);
                if (start == null || end == null)
                    return double.PositiveInfinity;
                double g1 = face.Surface.PointAt(pcurve.StartPoint) | start.Position;
                double g2 = face.Surface.PointAt(pcurve.EndPoint) | end.Position;
                return Math.Max(g1, g2);
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// Matches by reference, with object casts so that no overloaded equality operator is used.
        /// An exception while listing the face's edges gives false.
        /// </summary>
        private static bool FaceContainsBoundaryEdge(Face face, Edge edge)
        {
            if (face == null || edge == null)
                return false;
            try
            {
                foreach (Edge existing in face.AllEdges)
                    if ((object)existing == (object)edge)
                        return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Checks membership, picks the explicit tolerance when it is positive and otherwise
        /// precision, and asks BRepOffsetTrim to prepare the replacement, which also reports the
        /// direction. The face is edited only after both checks pass; every false return happens
        /// before ReplaceEdgeKnownDirection is called.
        /// </summary>
        private static bool TryReplaceFaceEdgeChecked(Face face, Edge toReplace, Edge replaceWith, double precision, string context, double explicitTolerance = 0.0)
        {
            if (!FaceContainsBoundaryEdge(face, toReplace))
            {
                TraceThick(context + " rejected edge replacement: source edge is not a boundary of the target face");
                return false;
            }

            string reason;
            double validationTolerance = explicitTolerance > 0.0
                ? explicitTolerance
                : precision;
            TraceThick(context + " prepare edge replacement precision=" + precision.ToString("R") +
                " explicit=" + explicitTolerance.ToString("R") +
                " replacementTolerance=" + validationTolerance.ToString("R"));
            bool prepared = BRepOffsetTrim.TryPrepareFaceEdgeReplacement(
                face,
                toReplace,
                replaceWith,
                validationTolerance,
                out bool sameDirection,
                out reason);
            if (!prepared)
            {
                TraceThick(context + " rejected edge replacement: " + reason);
                return false;
            }
            face.ReplaceEdgeKnownDirection(toReplace, replaceWith, sameDirection, true, double.PositiveInfinity, false, null, true);
            TraceThick(context + " accepted edge replacement sameDirection=" + sameDirection.ToString() +
                " replacementTolerance=" + validationTolerance.ToString("R"));
            return true;
        }

        /// <summary>
        /// Replaces the edge's pcurve on one face with a fresh projection of its 3D curve. The
        /// projection is reversed when the edge runs backward on the face and shifted into the
        /// periodic range of the face's area extent. It is stored in whichever slot, primary or
        /// secondary, holds this face. Missing inputs, a face the edge does not reference, or a
        /// null projection leave the edge untouched.
        /// </summary>
        private static void TryReprojectEdgeOnFace(Edge edge, Face face, double tolerance, string context)
        {
            if (edge?.Curve3D == null || face?.Surface == null)
                return;
            if ((object)edge.PrimaryFace != (object)face && (object)edge.SecondaryFace != (object)face)
                return;
            try
            {
                bool forward = edge.Forward(face);
                ICurve2D pcurve = face.Surface.GetProjectedCurve(edge.Curve3D, tolerance);
                if (pcurve == null)
                    return;
                if (!forward)
                    pcurve.Reverse();
                try
                {
                    // A failed periodic adjustment is ignored, so the unadjusted projection is
                    // still stored.
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), pcurve);
                }
                catch
                {
                }
                if ((object)edge.PrimaryFace == (object)face)
                    edge.SetPrimary(face, pcurve, forward);
                else
                    edge.SetSecondary(face, pcurve, forward);
            }
            catch (Exception ex)
            {
                TraceThick(context + " pcurve reprojection skipped: " + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when a key for the pair is already in the shared rejected-pair set;
        /// callers then skip the pair without using up any attempt budget.
        /// </summary>
        private static bool IsCachedRejectedThickIntersectionPair(Edge first, Edge second, string context)
        {
            if (thickIntersectionRejectedPairs == null || thickIntersectionRejectedPairs.Count == 0)
                return false;
            string key;
            if (!TryMakeThickIntersectionPairKey(first, second, out key))
                return false;
            if (!thickIntersectionRejectedPairs.Contains(key))
                return false;
            TraceThick(context + " intersection edge skipped: cached failed pair");
            return true;
        }

        private static void CacheRejectedThickIntersectionPair(Edge first, Edge second, string reason)
        {
            string key;
            if (!TryMakeThickIntersectionPairKey(first, second, out key))
                return;
            if (thickIntersectionRejectedPairs == null)
                thickIntersectionRejectedPairs = new System.Collections.Generic.HashSet<string>();
            // HashSet.Add returns false for a key already present, so each rejected pair is traced
            // only once.
            if (thickIntersectionRejectedPairs.Add(key))
                TraceThick("intersection failed pair cached: " + (reason ?? "failed"));
        }

        /// <summary>
        /// Builds an order-independent key by sorting the two edge hashes and, separately, the two
        /// primary-face hashes. Example: edge hashes 17 and 5 with face hashes 9 and 3 give
        /// "3/9:5/17" in either argument order. A missing primary face hashes as 0.
        /// </summary>
        private static bool TryMakeThickIntersectionPairKey(Edge first, Edge second, out string key)
        {
            key = null;
            if (first == null || second == null)
                return false;
            int firstEdgeHash = first.GetHashCode();
            int secondEdgeHash = second.GetHashCode();
            if (secondEdgeHash < firstEdgeHash)
            {
                int tmp = firstEdgeHash;
                firstEdgeHash = secondEdgeHash;
                secondEdgeHash = tmp;
            }
            int firstFaceHash = first.PrimaryFace?.GetHashCode() ?? 0;
            int secondFaceHash = second.PrimaryFace?.GetHashCode() ?? 0;
            if (secondFaceHash < firstFaceHash)
            {
                int tmp = firstFaceHash;
                firstFaceHash = secondFaceHash;
                secondFaceHash = tmp;
            }
            key = firstFaceHash.ToString() + "/" + secondFaceHash.ToString() + ":" +
                firstEdgeHash.ToString() + "/" + secondEdgeHash.ToString();
            return true;
        }

        /// <summary>
        /// Both edges need a primary face. In raw join mode the distance check is skipped entirely.
        /// Otherwise the limit is max(4*validationTolerance, max(1000*precision, 1e-5)). Example:
        /// validation 1e-6 and precision 1e-8 give max(4e-6, 1e-5) = 1e-5. Pairs over the limit are
        /// cached as rejected.
        /// </summary>
        private static bool ShouldAttemptThickIntersectionPair(
            Edge first,
            Edge second,
            double precision,
            string context)
        {
            if (first?.PrimaryFace == null || second?.PrimaryFace == null)
                return false;
            if (UseRawOffsetIntersectionJoin())
                return true;
            double validationTolerance = IxviToReplacementValidationTolerance(first.PrimaryFace, second.PrimaryFace, precision);
            double pairDistance = OpenEdgePairCurveDistance(first, second);
            double maxPairDistance = Math.Max(validationTolerance * 4.0, Math.Max(precision * 1000.0, 1.0e-05));
            if (pairDistance > maxPairDistance)
            {
                TraceThick(context + " intersection edge skipped: open curves too far distance=" + pairDistance.ToString("R") +
                    " limit=" + maxPairDistance.ToString("R"));
                CacheRejectedThickIntersectionPair(first, second, "open curves too far");
                return false;
            }
            return true;
        }

        /// <summary>
        /// The cache and distance checks come before the budget, so skipped pairs consume no
        /// attempts. After the counter is incremented, every attempt counts whether or not it
        /// succeeds. Orientation and same-parameter checks run on the new edge before either face
        /// is changed. Each later failure restores the faces' edge references and caches the pair.
        /// </summary>
        private static bool TryReplaceOpenEdgePairWithIntersection(
            Edge first,
            Edge second,
            double precision,
            string context)
        {
            if (IsCachedRejectedThickIntersectionPair(first, second, context))
                return false;
            if (!ShouldAttemptThickIntersectionPair(first, second, precision, context))
                return false;
            int maxAttempts = GetMaxThickIntersectionEdgeAttempts();
            if (thickIntersectionEdgeAttempts >= maxAttempts)
            {
                TraceThick(context + " intersection edge skipped: budget exhausted");
                return false;
            }
            thickIntersectionEdgeAttempts++;

            Edge shared;
            BRepSectionEdgeCandidate boundarySplitCandidate;
            string reason;
            // When no shared edge can be built, the split candidate returned by the creation step
            // is tried as a boundary split before the pair is cached as rejected.
            if (!TryCreateSharedEdgeForOpenPair(first, second, precision, context, out shared, out boundarySplitCandidate, out reason))
            {
                string splitReason;
                if (TryReplaceOpenEdgePairWithBoundarySplit(first, second, precision, context, boundarySplitCandidate, out splitReason))
                    return true;
                TraceThick(context + " intersection edge failed: " + reason + "; boundary split failed: " + splitReason);
                CacheRejectedThickIntersectionPair(first, second, reason ?? splitReason);
                return false;
            }

            Face face1 = first.PrimaryFace;
            Face face2 = second.PrimaryFace;
            if (face1 == null || face2 == null)
                return false;

            if (!TryOrientSharedEdgeForReplacement(shared, first, second, precision, context + " intersection"))
            {
                CacheRejectedThickIntersectionPair(first, second, "orientation failed");
                return false;
            }
            if (!TryValidateSharedEdgeSameParameter(shared, face1, face2, precision, context + " intersection candidate"))
            {
                CacheRejectedThickIntersectionPair(first, second, "same-parameter validation failed");
                return false;
            }
            bool replaced1 = face1.IxviToReplaceBoundaryEdgeReference(first, shared);
            bool replaced2 = face2.IxviToReplaceBoundaryEdgeReference(second, shared);
            // When only one face accepted the swap, that face alone is switched back to its old
            // edge, so neither face is left referencing the shared edge.
            if (!replaced1 || !replaced2)
            {
                TraceThick(context + " intersection edge reference replace failed");
                if (replaced1)
                    face1.IxviToReplaceBoundaryEdgeReference(shared, first);
                if (replaced2)
                    face2.IxviToReplaceBoundaryEdgeReference(shared, second);
                CacheRejectedThickIntersectionPair(first, second, "reference replace failed");
                return false;
            }

            // Validation runs with both faces already holding the shared edge; on failure both
            // references are switched back.
            if (!TryValidateSharedEdgeReplacement(face1, face2, precision, context + " intersection"))
            {
                face1.IxviToReplaceBoundaryEdgeReference(shared, first);
                face2.IxviToReplaceBoundaryEdgeReference(shared, second);
                CacheRejectedThickIntersectionPair(first, second, "replacement validation failed");
                return false;
            }
            // The old edges are detached from their vertices only after validation passed, so
            // every rollback above leaves them attached. The faces' vertex state is then cleared
            // because their edges changed.
            first.DisconnectFromVertices();
            second.DisconnectFromVertices();
            face1.ClearVertices();
            face2.ClearVertices();
            TraceThick(context + " connected with surface intersection edge");
            return true;
        }

        /// <summary>
        /// Same steps as TryReplaceOpenEdgePairWithIntersection, with "history" in trace contexts
        /// and cache reasons. It uses the same rejected-pair cache and attempt counter, so a pair
        /// rejected through either path is skipped by both.
        /// </summary>
        private static bool TryReplaceOpenEdgePairWithIntersectionFromHistory(
            Edge first,
            Edge second,
            double precision,
            string context)
        {
            if (IsCachedRejectedThickIntersectionPair(first, second, context))
                return false;
            if (!ShouldAttemptThickIntersectionPair(first, second, precision, context))
                return false;
            int maxAttempts = GetMaxThickIntersectionEdgeAttempts();
            if (thickIntersectionEdgeAttempts >= maxAttempts)
            {
                TraceThick(context + " history intersection edge skipped: budget exhausted");
                return false;
            }
            thickIntersectionEdgeAttempts++;

            Edge shared;
            BRepSectionEdgeCandidate boundarySplitCandidate;
            string reason;
            if (!TryCreateSharedEdgeForOpenPair(first, second, precision, context + " history", out shared, out boundarySplitCandidate, out reason))
            {
                string splitReason;
                if (TryReplaceOpenEdgePairWithBoundarySplit(first, second, precision, context + " history", boundarySplitCandidate, out splitReason))
                    return true;
                TraceThick(context + " history intersection edge failed: " + reason + "; boundary split failed: " + splitReason);
                CacheRejectedThickIntersectionPair(first, second, reason ?? splitReason);
                return false;
            }

            Face face1 = first.PrimaryFace;
            Face face2 = second.PrimaryFace;
            if (face1 == null || face2 == null)
                return false;

            if (!TryOrientSharedEdgeForReplacement(shared, first, second, precision, context + " history intersection"))
            {
                CacheRejectedThickIntersectionPair(first, second, "history orientation failed");
                return false;
            }
            if (!TryValidateSharedEdgeSameParameter(shared, face1, face2, precision, context + " history intersection candidate"))
            {
                CacheRejectedThickIntersectionPair(first, second, "history same-parameter validation failed");
                return false;
            }
            bool replaced1 = face1.IxviToReplaceBoundaryEdgeReference(first, shared);
            bool replaced2 = face2.IxviToReplaceBoundaryEdgeReference(second, shared);
            if (!replaced1 || !replaced2)
            {
                TraceThick(context + " history intersection edge reference replace failed");
                if (replaced1)
                    face1.IxviToReplaceBoundaryEdgeReference(shared, first);
                if (replaced2)
                    face2.IxviToReplaceBoundaryEdgeReference(shared, second);
                CacheRejectedThickIntersectionPair(first, second, "history reference replace failed");
                return false;
            }

            if (!TryValidateSharedEdgeReplacement(face1, face2, precision, context + " history intersection"))
            {
                face1.IxviToReplaceBoundaryEdgeReference(shared, first);
                face2.IxviToReplaceBoundaryEdgeReference(shared, second);
                CacheRejectedThickIntersectionPair(first, second, "history replacement validation failed");
                return false;
            }
            first.DisconnectFromVertices();
            second.DisconnectFromVertices();
            face1.ClearVertices();
            face2.ClearVertices();
            TraceThick(context + " connected with history surface intersection edge");
            return true;
        }

        /// <summary>
        /// Strategies are tried in order: a shared intersection edge, then a clipped section
        /// candidate. If a boundary split candidate appears, it is handed back with a false result
        /// so the caller can split instead. Last comes the support-section fallback, used only when
        /// its environment switch is on. A support edge is accepted only when both faces have at
        /// least one boundary pave.
        /// </summary>
        private static bool TryCreateSharedEdgeForOpenPair(
            Edge first,
            Edge second,
            double precision,
            string context,
            out Edge shared,
            out BRepSectionEdgeCandidate boundarySplitCandidate,
            out string reason)
        {
            boundarySplitCandidate = null;
            if (BRepOffsetTrim.TryCreateSharedIntersectionEdge(first, second, precision, TraceThick, out shared, out reason))
                return true;
            if (TryCreateDirectOrSplitCandidateEdge(first, second, precision, out shared, out boundarySplitCandidate, out reason))
                return true;
            string candidateReason = reason;
            if (boundarySplitCandidate != null)
            {
                // The section candidate is valid for an actual face-local boundary split, but
                // adopting its 3D edge directly would create an unsharable external edge.
                reason = candidateReason ?? "direct section can only be used by splitting face-local boundary loops";
                return false;
            }
            if (!UseThickSupportSectionFallback())
            {
                reason = candidateReason ?? "support section fallback disabled for thick shell trim";
                return false;
            }
            BRepSectionEdgeCandidate support;
            string supportReason;
            if (BRepOffsetTrim.TryCreateSupportSharedIntersectionCandidate(first, second, precision, TraceThick, out support, out supportReason))
            {
                int firstPaveCount = support.FirstBoundaryPaves?.Count ?? 0;
                int secondPaveCount = support.SecondBoundaryPaves?.Count ?? 0;
                if (firstPaveCount > 0 && secondPaveCount > 0)
                {
                    shared = support.Edge;
                    reason = null;
                    return true;
                }
                TraceThick(context + " support intersection rejected: missing boundary paves" +
                    " first=" + firstPaveCount.ToString() +
                    " second=" + secondPaveCount.ToString());
            }
            else
            {
                TraceThick(context + " support intersection failed: " + supportReason);
            }
            // Prefers the support-section reason and falls back to the earlier candidate reason
            // when the support attempt gave none.
            reason = supportReason ?? candidateReason;
            return false;
        }

        /// <summary>
        /// True only when IXVITO_THICK_SUPPORT_SECTION is "1" or "true" in any letter case; an
        /// exception while reading the variable gives false.
        /// </summary>
        private static bool UseThickSupportSectionFallback()
        {
            try
            {
                string env = Environment.GetEnvironmentVariable("IXVITO_THICK_SUPPORT_SECTION");
                if (env == "1" || string.Equals(env, "true", StringComparison.OrdinalIgnoreCase))
                    return true;
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// On success the candidate's edge becomes the shared edge. On failure
        /// boundarySplitCandidate keeps whatever the clipped-candidate call set, which is how a
        /// split candidate reaches the caller.
        /// </summary>
        private static bool TryCreateDirectOrSplitCandidateEdge(
            Edge first,
            Edge second,
            double precision,
            out Edge shared,
            out BRepSectionEdgeCandidate boundarySplitCandidate,
            out string reason)
        {
            shared = null;
            boundarySplitCandidate = null;
            BRepSectionEdgeCandidate candidate;
            if (BRepOffsetTrim.TryCreateClippedSharedIntersectionCandidate(first, second, precision, TraceThick, out candidate, out boundarySplitCandidate, out reason))
            {
                shared = candidate.Edge;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Joins the pair by splitting the faces' boundary loops at the section edge instead of
        /// swapping edge references. It finds the loop holding each open edge, picks start and end
        /// paves on each loop, and fuses shared section vertices. It then builds a virtual trim per
        /// face and commits both trims together. Each failure returns false with a reason naming
        /// the failing stage.
        /// </summary>
        private static bool TryReplaceOpenEdgePairWithBoundarySplit(
            Edge first,
            Edge second,
            double precision,
            string context,
            BRepSectionEdgeCandidate candidate,
            out string reason)
        {
            reason = null;
            if (candidate == null)
            {
                reason = "no reusable boundary split candidate";
                return false;
            }

            Face face1 = first?.PrimaryFace;
            Face face2 = second?.PrimaryFace;
            Edge section = candidate.Edge;
            if (face1 == null || face2 == null || section == null)
            {
                reason = "missing face or section edge";
                return false;
            }
            double tolerance = IxviToReplacementValidationTolerance(face1, face2, precision);

            Edge[] loop1;
            Edge[] loop2;
            bool ignoredClosed;
            int ignoredIndex;
            // Only the loop edges are used here; the closed flag and the edge index are discarded.
            if (!TryGetLoopContainingEdge(face1, first, out ignoredClosed, out ignoredIndex, out loop1) ||
                !TryGetLoopContainingEdge(face2, second, out ignoredClosed, out ignoredIndex, out loop2))
            {
                reason = "open edge is not on both face boundary loops before split";
                return false;
            }

            IxviToBoundarySplitPaves firstPaves;
            IxviToBoundarySplitPaves secondPaves;
            if (!TrySelectBoundarySplitPaves(face1, section, candidate.FirstBoundaryPaves, loop1, tolerance, out firstPaves, out reason))
            {
                reason = "first face paves: " + reason;
                return false;
            }
            if (!TrySelectBoundarySplitPaves(face2, section, candidate.SecondBoundaryPaves, loop2, tolerance, out secondPaves, out reason))
            {
                reason = "second face paves: " + reason;
                return false;
            }
            if (!TryPrepareBoundarySplitSectionVertices(section, face1, face2, firstPaves, secondPaves, tolerance, out reason))
            {
                reason = "section vertices: " + reason;
                return false;
            }

            IxviToVirtualBoundaryTrim trim1;
            IxviToVirtualBoundaryTrim trim2;
            if (!TryBuildVirtualBoundaryTrim(face1, first, firstPaves, section, tolerance, context + " face1", out trim1, out reason))
            {
                reason = "first face virtual trim: " + reason;
                return false;
            }
            if (!TryBuildVirtualBoundaryTrim(face2, second, secondPaves, section, tolerance, context + " face2", out trim2, out reason))
            {
                reason = "second face virtual trim: " + reason;
                return false;
            }
            if (!TryCommitVirtualBoundaryTrims(face1, face2, trim1, trim2, tolerance, context, out reason))
                return false;

            // The trims are already committed at this point, so an exception while detaching the
            // old edges is ignored instead of failing the join.
            try { first.DisconnectFromVertices(); } catch { }
            try { second.DisconnectFromVertices(); } catch { }
            face1.ClearVertices();
            face2.ClearVertices();
            TraceThick(context + " connected with virtual boundary split section edge");
            return true;
        }

        /// <summary>
        /// First tries a pcurve-trim construction of the section. If that fails, it fuses one
        /// vertex per end from both faces' paves and the section endpoint, shares those vertices
        /// between the paves and the section, and rebuilds the section curves. The rebuild uses the
        /// boundary pcurves where possible and otherwise moves the existing curves onto the fused
        /// points. Last, it records each vertex's UV on both faces.
        /// </summary>
        private static bool TryPrepareBoundarySplitSectionVertices(
            Edge section,
            Face face1,
            Face face2,
            IxviToBoundarySplitPaves firstPaves,
            IxviToBoundarySplitPaves secondPaves,
            double tolerance,
            out string reason)
        {
            reason = null;
            if (section?.Curve3D == null || face1 == null || face2 == null || firstPaves == null || secondPaves == null)
            {
                reason = "missing inputs";
                return false;
            }

            string pcurveSectionReason;
            if (TryPrepareBoundarySplitSectionByPcurveTrim(
                    section, face1, face2,
                    firstPaves, secondPaves,
                    tolerance,
                    out pcurveSectionReason))
            {
                return true;
            }
            if (!string.IsNullOrEmpty(pcurveSectionReason))
                TraceThick("GetRawOffset history batch pcurve-trim section rejected: " + pcurveSectionReason);

            GeoPoint start;
            // Combines the first face's pave, the second face's pave and the section's own
            // endpoint into one point within tolerance.
            if (!TryFuseBoundaryPavePoint(firstPaves.StartPave, secondPaves.StartPave, section.Curve3D.StartPoint, tolerance, out start, out reason))
            {
                reason = "start vertex " + reason;
                return false;
            }
            GeoPoint end;
            if (!TryFuseBoundaryPavePoint(firstPaves.EndPave, secondPaves.EndPave, section.Curve3D.EndPoint, tolerance, out end, out reason))
            {
                reason = "end vertex " + reason;
                return false;
            }

            // One new vertex per end, shared by both faces' paves and the section, so both faces
            // reference the same vertex at each end.
            Vertex startVertex = new Vertex(start);
            Vertex endVertex = new Vertex(end);
            AddBoundaryPavePosition(startVertex, firstPaves.StartPave);
            AddBoundaryPavePosition(startVertex, secondPaves.StartPave);
            AddBoundaryPavePosition(endVertex, firstPaves.EndPave);
            AddBoundaryPavePosition(endVertex, secondPaves.EndPave);
            firstPaves.StartVertex = startVertex;
            firstPaves.EndVertex = endVertex;
            secondPaves.StartVertex = startVertex;
            secondPaves.EndVertex = endVertex;
            section.SetVertices(startVertex, endVertex);

            ICurve rebuiltCurve;
            ICurve2D rebuiltPcurveOnFirst;
            ICurve2D rebuiltPcurveOnSecond;
            string boundrySectionReason;
            if (TryRebuildSectionFromBoundaryPcurves(
                    section,
                    face1,
                    face2,
                    firstPaves,
                    secondPaves,
                    start,
                    end,
                    tolerance,
                    out rebuiltCurve,
                    out rebuiltPcurveOnFirst,
                    out rebuiltPcurveOnSecond,
                    out boundrySectionReason))
            {
                // The rebuilt pcurves are stored as forward, each in whichever slot of the section
                // holds that face. If the section references neither slot for a face, the method
                // fails.
                section.Curve3D = rebuiltCurve;
                if ((object)section.PrimaryFace == (object)face1)
                    section.SetPrimary(face1, rebuiltPcurveOnFirst, true);
                else if ((object)section.SecondaryFace == (object)face1)
                    section.SetSecondary(face1, rebuiltPcurveOnFirst, true);
                else
                {
                    reason = "section edge does not own first face";
                    return false;
                }
                if ((object)section.PrimaryFace == (object)face2)
                    section.SetPrimary(face2, rebuiltPcurveOnSecond, true);
                else if ((object)section.SecondaryFace == (object)face2)
                    section.SetSecondary(face2, rebuiltPcurveOnSecond, true);
                else
                {
                    reason = "section edge does not own second face";
                    return false;
                }
                TraceThick("GetRawOffset history batch rebuilt section from boundary pcurves" +
                    " faces=" + (face1.Surface?.GetType().Name ?? "null") +
                    "/" + (face2.Surface?.GetType().Name ?? "null"));
            }
            else
            {
                TraceThick("GetRawOffset history batch boundary pcurve rebuild failed: " + boundrySectionReason);
                // Fallback: move the 3D curve onto the fused points, then each face's pcurve onto
                // that face's pave points.
                if (!TryRetargetSectionCurve(section, start, end, tolerance, out reason))
                    return false;
                if (!TryRetargetSectionPcurve(section, face1, firstPaves.StartPave.FacePoint, firstPaves.EndPave.FacePoint, tolerance, out reason))
                {
                    reason = "face1 pcurve " + reason;
                    return false;
                }
                if (!TryRetargetSectionPcurve(section, face2, secondPaves.StartPave.FacePoint, secondPaves.EndPave.FacePoint, tolerance, out reason))
                {
                    reason = "face2 pcurve " + reason;
                    return false;
                }
            }

            // The UV positions of both vertices are recorded on each face with that face's pave
            // points; the reason is prefixed with the failing face.
            if (!TryAddSectionVertexUv(section, face1, startVertex, endVertex, firstPaves.StartPave.FacePoint, firstPaves.EndPave.FacePoint, tolerance, out reason))
            {
                reason = "face1 " + reason;
                return false;
            }
            if (!TryAddSectionVertexUv(section, face2, startVertex, endVertex, secondPaves.StartPave.FacePoint, secondPaves.EndPave.FacePoint, tolerance, out reason))
            {
                reason = "face2 " + reason;
                return false;
            }
            return true;
        }
    }
}
