/*
 * Rebuilds and checks boundaries that two faces share while rounding edges of a B-Rep. One method
 * merges two prepared boundary edges into a single edge. It picks the 3D carrier that best fits
 * both faces' pcurves, moves neighbouring edges onto one pair of vertices, and swaps each face's
 * reference to the new edge. Two shell scans find an edge that matches an exact curve: one checks
 * endpoint, curve and pcurve residuals, the other checks the tangent-plane angle between the two
 * faces. A validator runs the two scans in that order. Another method rebuilds a face's 2D area so
 * the uv image of an exact curve replaces the stored boundary segment. The static methods share no
 * state and report failures through an out reason string.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using MathNet.Numerics.Providers.LinearAlgebra;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        // Prepared fillet centers use exact pcurves shared by grown and unchanged carriers. They must replace
        // the stored boundary reference directly; orientation folding depends on the supporting surface parameter
        // domain and is not a valid oriented-connection precondition for this reconstruction.
        private static bool IxviToSharePreparedExactBoundary(
            Face firstFace,
            Edge firstEdge,
            Face secondFace,
            Edge secondEdge,
            ICurve exactCurve,
            double tolerance,
            out Edge sharedEdge,
            out string reason)
        {
            // Trace helper that prints a face as its hash code, or "null", so the same face can be
            // recognised across trace lines.
            string FaceHash(Face face) => face == null ? "null" : face.GetHashCode().ToString();
            // Trace helper that prints a vertex's hash, position and incident-edge count. The
            // count shows how many edges still hang on a vertex before and after rewiring.
            string VertexState(Vertex vertex) => vertex == null
                ? "null"
                : vertex.GetHashCode().ToString() + " pos=" + vertex.Position.ToString() +
                  " incident=" + vertex.Edges.Length.ToString();
            // Checks by reference identity whether the edge still appears in the face's AllEdges.
            // A null face or a null edge array counts as not contained.
            bool ContainsBoundaryEdge(Face face, Edge edge)
            {
                Edge[] faceEdges = face?.AllEdges;
                if (faceEdges == null)
                {
                    return false;
                }
                for (int i = 0; i < faceEdges.Length; i++)
                {
                    if (ReferenceEquals(faceEdges[i], edge))
                    {
                        return true;
                    }
                }
                return false;
            }
            // Moves each edge that borders the given face and ends at retiredVertex onto
            // authoritativeVertex, leaving replacedBoundary untouched. Null vertices, or a retired
            // vertex that already is the authoritative one, make this a no-op.
            void RewireFaceVertex(Face face, Edge replacedBoundary, Vertex retiredVertex, Vertex authoritativeVertex)
            {
                if (retiredVertex == null || authoritativeVertex == null ||
                    ReferenceEquals(retiredVertex, authoritativeVertex))
                {
                    return;
                }
                foreach (Edge incident in retiredVertex.Edges)
                {
                    // The replaced boundary is skipped because it is detached from the face later
                    // and replaced by the new shared edge as a whole.
                    if (incident == null || ReferenceEquals(incident, replacedBoundary))
                    {
                        continue;
                    }
                    // An edge is rewired only if it touches this face on either side and really
                    // ends at the retired vertex. Edges of other faces keep their own vertex
                    // reference.
                    if ((!ReferenceEquals(incident.PrimaryFace, face) &&
                            !ReferenceEquals(incident.SecondaryFace, face)) ||
                        (!ReferenceEquals(incident.Vertex1, retiredVertex) &&
                            !ReferenceEquals(incident.Vertex2, retiredVertex)))
                    {
                        continue;
                    }
                    incident.ReplaceVertex(retiredVertex, authoritativeVertex);
                }
            }

            // Outputs are set before any early return, so each failure leaves sharedEdge null
            // unless a later step has already assigned it.
            sharedEdge = null;
            reason = null;
            if (firstFace == null || firstEdge == null || secondFace == null ||
                secondEdge == null || exactCurve == null)
            {
                reason = "missing prepared boundary";
                return false;
            }
            // Any exception in the reconstruction becomes a false result with the exception type
            // and message in reason.
            try
            {
                bool tracePreparedBoundary = false;
                try
                {
                    // Tracing is enabled only when the variable is "1" or "true" in any letter
                    // case. A failure while reading it leaves tracing off.
                    string traceFlag = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES");
                    tracePreparedBoundary = traceFlag == "1" ||
                        string.Equals(traceFlag, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                    // Tracing is diagnostic only.
                }
                // Writes one prefixed line to standard error when tracing is on. Write errors are
                // swallowed.
                void TracePreparedBoundary(string message)
                {
                    if (!tracePreparedBoundary)
                    {
                        return;
                    }
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges share] " + message);
                    }
                    catch
                    {
                        // Tracing must not affect the reconstruction result.
                    }
                }
                // Prints one edge as seen from the face it is meant to bound: both owning faces,
                // its orientation on that face and both vertices. It is called before and after
                // the share, so the two states can be compared.
                void TracePreparedEdge(string label, Face intendedFace, Edge edge)
                {
                    if (!tracePreparedBoundary || edge == null)
                    {
                        return;
                    }
                    TracePreparedBoundary(label +
                        " edge=" + edge.GetHashCode().ToString() +
                        " intendedFace=" + FaceHash(intendedFace) +
                        " primary=" + FaceHash(edge.PrimaryFace) +
                        " secondary=" + FaceHash(edge.SecondaryFace) +
                        " forward=" + edge.Forward(intendedFace).ToString() +
                        " v1={" + VertexState(edge.Vertex1) + "}" +
                        " v2={" + VertexState(edge.Vertex2) + "}");
                }
                TracePreparedEdge("before first", firstFace, firstEdge);
                TracePreparedEdge("before second", secondFace, secondEdge);
                // Each pcurve is taken from the prepared edge on its own face. The same pcurve
                // objects are later attached to the new shared edge.
                ICurve2D firstPCurve = firstEdge.Curve2D(firstFace);
                ICurve2D secondPCurve = secondEdge.Curve2D(secondFace);
                if (firstPCurve == null || secondPCurve == null)
                {
                    reason = "missing prepared pcurve";
                    return false;
                }
                TracePreparedBoundary(
                    "pcurve types first=" + firstPCurve.GetType().FullName +
                    " second=" + secondPCurve.GetType().FullName);

                // The exact interface can involve periodic cylinder/offset parameters. Evaluate the
                // possible authoritative carrier plus both prepared pcurves, rather than choosing a
                // curve from a stale orientation assumption or scalar parameter distance.
                ICurve authoritativeCurve = null;
                // These start values are only placeholders. They are overwritten when a candidate
                // is accepted, and if none is accepted the method returns before using them.
                bool authoritativeForwardForFirst = true;
                bool authoritativeForwardForSecond = false;
                // Starting at MaxValue lets the first candidate that fits both faces become the
                // current best.
                double firstResidual = double.MaxValue;
                double secondResidual = double.MaxValue;
                double authoritativeResidual = double.MaxValue;
                // Candidates are tried in a fixed order: exact curve, then the first edge's
                // carrier, then the second's. Because replacement needs a strictly smaller score,
                // an earlier candidate wins a tie.
                ICurve[] candidateCurves = new ICurve[] { exactCurve, firstEdge.Curve3D, secondEdge.Curve3D };
                string[] candidateNames = new string[] { "authoritative", "first-prepared", "second-prepared" };
                string selectedCandidateName = "none";
                // Skips a candidate that resolves to a curve already in the set, for example a
                // prepared edge whose carrier is the exact curve itself.
                HashSet<ICurve> seenCurves = new HashSet<ICurve>();
                for (int i = 0; i < candidateCurves.Length; i++)
                {
                    ICurve candidateRoot = candidateCurves[i];
                    // Unwraps dual-surface curves down to their plain 3D curve. The loop stops if
                    // the inner curve is null or is the same object, so it cannot spin forever.
                    while (candidateRoot is DualSurfaceCurve)
                    {
                        IDualSurfaceCurve dual = candidateRoot as IDualSurfaceCurve;
                        if (dual == null || dual.Curve3D == null || ReferenceEquals(candidateRoot, dual.Curve3D))
                        {
                            break;
                        }
                        candidateRoot = dual.Curve3D;
                    }
                    if (candidateRoot == null || !seenCurves.Add(candidateRoot))
                    {
                        continue;
                    }
                    // A candidate must yield an orientation and residual against both faces'
                    // pcurves. If either face fails, the candidate is dropped.
                    if (!TryPCurveOrientation(firstFace, firstPCurve, candidateRoot, out bool forwardFirst, out double firstCandidateResidual) ||
                        !TryPCurveOrientation(secondFace, secondPCurve, candidateRoot, out bool forwardSecond, out double secondCandidateResidual))
                    {
                        continue;
                    }
                    // A candidate is scored by its worse residual. For example, residuals 1e-7 and
                    // 3e-6 score 3e-6, which beats another candidate scoring 5e-6.
                    double candidateMaximum = Math.Max(firstCandidateResidual, secondCandidateResidual);
                    TracePreparedBoundary(
                        "curve candidate=" + candidateNames[i] +
                        " type=" + candidateRoot.GetType().FullName +
                        " first=" + firstCandidateResidual.ToString("G17") +
                        " second=" + secondCandidateResidual.ToString("G17"));
                    if (candidateMaximum >= authoritativeResidual)
                    {
                        continue;
                    }
                    authoritativeCurve = candidateRoot;
                    authoritativeForwardForFirst = forwardFirst;
                    authoritativeForwardForSecond = forwardSecond;
                    firstResidual = firstCandidateResidual;
                    secondResidual = secondCandidateResidual;
                    authoritativeResidual = candidateMaximum;
                    selectedCandidateName = candidateNames[i];
                }
                // No candidate fitting both faces means the edge orientations cannot be set.
                if (authoritativeCurve == null)
                {
                    reason = "prepared pcurve orientation could not be resolved";
                    return false;
                }
                // The best candidate can still be poor, so each residual is checked against
                // tolerance on its own.
                if (firstResidual > tolerance || secondResidual > tolerance)
                {
                    reason = "prepared pcurve orientation residuals first=" + firstResidual.ToString("G17") +
                        " second=" + secondResidual.ToString("G17");
                    return false;
                }
                TracePreparedBoundary(
                    "selected curve=" + selectedCandidateName +
                    " type=" + authoritativeCurve.GetType().FullName +
                    " maxResidual=" + authoritativeResidual.ToString("G17"));
                double firstMapError = double.MaxValue;
                double secondMapError = double.MaxValue;
                // Maps each prepared edge's vertices onto the start and end of the chosen curve.
                // The mapping errors appear in the failure reason.
                if (!IxviToTryMapPreparedBoundaryVertices(firstEdge, authoritativeCurve, tolerance,
                        out Vertex firstStart, out Vertex firstEnd, out firstMapError) ||
                    !IxviToTryMapPreparedBoundaryVertices(secondEdge, authoritativeCurve, tolerance,
                        out Vertex secondStart, out Vertex secondEnd, out secondMapError))
                {
                    reason = "prepared endpoint mapping failed first=" + firstMapError.ToString("G17") +
                        " second=" + secondMapError.ToString("G17");
                    return false;
                }
                // The | operator gives the distance between the two points. Both edges must agree
                // at each end of the chosen curve, and NaN is rejected explicitly because
                // comparisons with NaN are always false.
                double startError = firstStart.Position | secondStart.Position;
                double endError = firstEnd.Position | secondEnd.Position;
                if (!double.IsFinite(startError) || !double.IsFinite(endError) ||
                    startError > tolerance || endError > tolerance)
                {
                    reason = "prepared endpoint topology mismatch start=" + startError.ToString("G17") +
                        " end=" + endError.ToString("G17");
                    return false;
                }
                TracePreparedBoundary(
                    "mapped firstStart={" + VertexState(firstStart) + "} firstEnd={" + VertexState(firstEnd) +
                    "} secondStart={" + VertexState(secondStart) + "} secondEnd={" + VertexState(secondEnd) +
                    "} orientationFirst=" + authoritativeForwardForFirst.ToString() +
                    " orientationSecond=" + authoritativeForwardForSecond.ToString() +
                    " endpointResidualFirst=" + firstMapError.ToString("G17") +
                    " endpointResidualSecond=" + secondMapError.ToString("G17"));
                // The two faces must run along the shared edge in opposite directions. Equal
                // orientation flags cannot form the two sides of one edge.
                if (authoritativeForwardForFirst == authoritativeForwardForSecond)
                {
                    reason = "prepared boundary faces have the same wire orientation";
                    return false;
                }
                // This is checked just before any mutation, so an edge already removed from its
                // face stops the share before either face is changed.
                if (!ContainsBoundaryEdge(firstFace, firstEdge) || !ContainsBoundaryEdge(secondFace, secondEdge))
                {
                    reason = "prepared boundary is no longer referenced by its face";
                    return false;
                }

                // The new edge takes the first edge's mapped vertices as its start and end, with
                // the first face as primary and the second as secondary.
                sharedEdge = new Edge(authoritativeCurve, firstStart, firstEnd);
                sharedEdge.SetPrimary(firstFace, firstPCurve, authoritativeForwardForFirst);
                sharedEdge.SetSecondary(secondFace, secondPCurve, authoritativeForwardForSecond);
                // If a prepared endpoint was unchanged, it may still be the original STEP vertex whose
                // XYZ belonged to only the two replaced cylinder boundaries. VERTEX_POINT then owns the
                // coordinate of every ADVANCED_FACE incident to a shared vertex and retained auxiliary
                // edges. Rewire those references to the carrier endpoint so the stable-br round trip does
                // not introduce a second B-Rep vertex with the same topological key.
                RewireFaceVertex(secondFace, secondEdge, secondStart, firstStart);
                // Only the second face's neighbouring edges are rewired. The shared edge already
                // holds the first edge's vertices, so the first face's neighbours match it.
                RewireFaceVertex(secondFace, secondEdge, secondEnd, firstEnd);
                // Each face swaps its stored reference from the prepared edge to the shared edge.
                // If either swap reports failure, sharedEdge is cleared.
                if (!firstFace.IxviToReplaceBoundaryEdgeReference(firstEdge, sharedEdge) ||
                    !secondFace.IxviToReplaceBoundaryEdgeReference(secondEdge, sharedEdge))
                {
                    reason = "prepared boundary reference replacement failed";
                    sharedEdge = null;
                    return false;
                }
                // The old edges are detached only after both references point at the shared edge.
                firstEdge.DisconnectFromFace(firstFace);
                secondEdge.DisconnectFromFace(secondFace);
                TracePreparedEdge("after local share first-face", firstFace, sharedEdge);
                TracePreparedEdge("after local share second-face", secondFace, sharedEdge);
                // The oriented-connection check runs on the fully installed edge, once both faces
                // hold it and the old edges are detached.
                if (!sharedEdge.IsOrientedConnection)
                {
                    reason = "prepared shared boundary is not an oriented connection";
                    sharedEdge = null;
                    return false;
                }
                // Vertex uv values are refreshed from the pcurves before residuals are measured.
                // On a residual failure here, sharedEdge stays assigned to the installed edge.
                IxviToRefreshSharedEdgeVertexUvFromPCurves(sharedEdge);
                double firstPCurveResidual = IxviToFacePCurveResidual(sharedEdge, firstFace);
                double secondPCurveResidual = IxviToFacePCurveResidual(sharedEdge, secondFace);
                if (!double.IsFinite(firstPCurveResidual) || firstPCurveResidual > tolerance ||
                    !double.IsFinite(secondPCurveResidual) || secondPCurveResidual > tolerance)
                {
                    reason = "prepared shared residuals first=" + firstPCurveResidual.ToString("G17") +
                        " second=" + secondPCurveResidual.ToString("G17");
                    return false;
                }
                return true;
            }
            catch (Exception exception)
            {
                reason = "prepared boundary sharing failed " + exception.GetType().Name + ": " +
                    exception.Message;
                return false;
            }
        }

        /// <summary>
        /// Scans a shell for an edge between two faces that follows exactCurve in either direction
        /// and whose pcurves fit both faces within tolerance. It returns true at the first such
        /// edge. The residual outputs hold the last measured values, or MaxValue if no edge got
        /// that far.
        /// </summary>
        private static bool IxviToHasSharedExactBoundary(
            Shell shell,
            ICurve exactCurve,
            double tolerance,
            out double primaryResidual,
            out double secondaryResidual,
            out string reason)
        {
            primaryResidual = double.MaxValue;
            secondaryResidual = double.MaxValue;
            reason = null;
            if (shell == null || exactCurve == null)
            {
                reason = "missing shell or exact curve";
                return false;
            }

            // Each edge appears in both faces' edge lists, so the set makes sure it is tested
            // once.
            var visitedEdges = new HashSet<Edge>();
            foreach (Face face in shell.Faces)
            {
                foreach (Edge edge in face.AllEdges)
                {
                    if (edge == null || !visitedEdges.Add(edge))
                    {
                        continue;
                    }
                    // Only edges with two faces and both vertices can be a shared boundary.
                    if (edge.PrimaryFace == null || edge.SecondaryFace == null ||
                        edge.Vertex1 == null || edge.Vertex2 == null)
                    {
                        continue;
                    }
                    // The endpoint residual is the larger gap at the two ends. For example,
                    // forward gaps 0.2 and 0.3 give 0.3, while reversed gaps 1e-6 and 2e-6 give
                    // 2e-6, so the reversed match is used.
                    double forwardEndpointResidual = Math.Max(
                        edge.Vertex1.Position | exactCurve.StartPoint,
                        edge.Vertex2.Position | exactCurve.EndPoint);
                    double reversedEndpointResidual = Math.Max(
                        edge.Vertex1.Position | exactCurve.EndPoint,
                        edge.Vertex2.Position | exactCurve.StartPoint);
                    // On a tie the forward direction is kept.
                    bool reverseCurve = reversedEndpointResidual < forwardEndpointResidual;
                    double endpointResidual = reverseCurve
                        ? reversedEndpointResidual
                        : forwardEndpointResidual;
                    // Matching endpoints alone is not enough, so the whole 3D curve is also
                    // compared with the exact curve in the chosen direction.
                    if (endpointResidual > tolerance ||
                        IxviToCurveResidual(edge.Curve3D, exactCurve, reverseCurve) > tolerance)
                    {
                        continue;
                    }
                    // These outputs are overwritten for each curve-matching edge. A later edge
                    // that fails the pcurve test leaves its own values here.
                    primaryResidual = IxviToFacePCurveResidual(edge, edge.PrimaryFace);
                    secondaryResidual = IxviToFacePCurveResidual(edge, edge.SecondaryFace);
                    if (double.IsFinite(primaryResidual) && double.IsFinite(secondaryResidual) &&
                        primaryResidual <= tolerance && secondaryResidual <= tolerance)
                    {
                        return true;
                    }
                }
            }
            reason = "no two-face shared exact boundary";
            return false;
        }

        /// <summary>
        /// Finds the first two-face edge that matches exactCurve, samples the angle between the two
        /// surfaces' normals along it, and compares the largest angle with the limit. The verdict
        /// comes from the first matching edge that has pcurves and non-null normals. An edge over
        /// the limit returns false without trying other edges.
        /// </summary>
        private static bool IxviToHasSharedG1Boundary(
            Shell shell,
            ICurve exactCurve,
            double curveTolerance,
            double maximumTangentPlaneAngleDegrees,
            out double measuredMaximumAngleDegrees,
            out string reason)
        {
            measuredMaximumAngleDegrees = double.MaxValue;
            reason = null;
            if (shell == null || exactCurve == null)
            {
                reason = "missing shell or exact curve";
                return false;
            }

            var visitedEdges = new HashSet<Edge>();
            foreach (Face face in shell.Faces)
            {
                foreach (Edge edge in face.AllEdges)
                {
                    // Edges without a 3D curve cannot be compared and are skipped, as are repeats.
                    if (edge?.Curve3D == null || !visitedEdges.Add(edge))
                    {
                        continue;
                    }
                    if (edge.PrimaryFace?.Surface == null || edge.SecondaryFace?.Surface == null ||
                        edge.Vertex1 == null || edge.Vertex2 == null)
                    {
                        continue;
                    }
                    double forwardEndpointResidual = Math.Max(
                        edge.Vertex1.Position | exactCurve.StartPoint,
                        edge.Vertex2.Position | exactCurve.EndPoint);
                    double reversedEndpointResidual = Math.Max(
                        edge.Vertex1.Position | exactCurve.EndPoint,
                        edge.Vertex2.Position | exactCurve.StartPoint);
                    bool reverseCurve = reversedEndpointResidual < forwardEndpointResidual;
                    double endpointResidual = reverseCurve
                        ? reversedEndpointResidual
                        : forwardEndpointResidual;
                    if (endpointResidual > curveTolerance ||
                        IxviToCurveResidual(edge.Curve3D, exactCurve, reverseCurve) > curveTolerance)
                    {
                        continue;
                    }

                    ICurve2D primaryCurve;
                    ICurve2D secondaryCurve;
                    // An exception while fetching either pcurve skips the edge instead of failing
                    // the check.
                    try
                    {
                        primaryCurve = edge.Curve2D(edge.PrimaryFace);
                        secondaryCurve = edge.Curve2D(edge.SecondaryFace);
                    }
                    catch
                    {
                        continue;
                    }
                    if (primaryCurve == null || secondaryCurve == null)
                    {
                        continue;
                    }

                    // The orientation flags flip the sample parameter so both pcurves are walked
                    // along the edge in the same 3D direction.
                    bool primaryForward = edge.Forward(edge.PrimaryFace);
                    bool secondaryForward = edge.Forward(edge.SecondaryFace);
                    double maximumAngle = 0d;
                    int maximumAngleSample = -1;
                    double maximumAngleParameter = 0d;
                    GeoPoint2D maximumPrimaryUv = GeoPoint2D.Origin;
                    GeoPoint2D maximumSecondaryUv = GeoPoint2D.Origin;
                    GeoVector maximumPrimaryNormalForTrace = GeoVector.NullVector;
                    GeoVector maximumSecondaryNormalForTrace = GeoVector.NullVector;
                    bool hasSamples = true;
                    // Samples are interior only, at index/66: index 1 gives about 0.01515 and
                    // index 33 gives 0.5. Parameters 0 and 1 are never sampled.
                    const int sampleCount = 65;
                    for (int index = 1; index <= sampleCount; index++)
                    {
                        double parameter = (double)index / (sampleCount + 1);
                        GeoPoint2D primaryUv = primaryCurve.PointAt(primaryForward ? parameter : 1d - parameter);
                        GeoPoint2D secondaryUv = secondaryCurve.PointAt(
                            secondaryForward ? parameter : 1d - parameter);
                        GeoVector primaryNormal = edge.PrimaryFace.Surface.GetNormal(primaryUv);
                        GeoVector secondaryNormal = edge.SecondaryFace.Surface.GetNormal(secondaryUv);
                        // A degenerate normal abandons this edge and records the reason. The scan
                        // then moves to the next edge, and the reason survives unless a later edge
                        // replaces it.
                        if (primaryNormal.IsNullVector() || secondaryNormal.IsNullVector())
                        {
                            hasSamples = false;
                            reason = "null surface normal on shared boundary";
                            break;
                        }
                        primaryNormal.Norm();
                        secondaryNormal.Norm();
                        // The dot product is clamped to [-1, 1] so rounding cannot push Acos
                        // outside its domain.
                        double cosine = Math.Max(-1d, Math.Min(1d, primaryNormal * secondaryNormal));
                        // Taking the absolute cosine ignores which way each normal points, so the
                        // angle lies in 0 to 90 degrees. A cosine of -0.98 gives about 11.48
                        // degrees.
                        double angle = Math.Acos(Math.Abs(cosine)) * 180d / Math.PI;
                        if (angle > maximumAngle)
                        {
                            maximumAngle = angle;
                            maximumAngleSample = index;
                            maximumAngleParameter = parameter;
                            maximumPrimaryUv = primaryUv;
                            maximumSecondaryUv = secondaryUv;
                            maximumPrimaryNormalForTrace = primaryNormal;
                            maximumSecondaryNormalForTrace = secondaryNormal;
                        }
                    }
                    if (!hasSamples)
                    {
                        continue;
                    }

                    measuredMaximumAngleDegrees = maximumAngle;
                    // Diagnostic output is written only when this variable is "1". It prints the
                    // worst sample, including the 3D gap between the two surface points there.
                    var environment = System.Environment.GetEnvironmentVariable(
                        "IXVITO_TRACE_FILLET_EXISTING_ENDPOINT");
                    if (string.Equals(environment, "1", StringComparison.OrdinalIgnoreCase))
                    {
                        GeoPoint maximumPrimaryPoint = edge.PrimaryFace.Surface.PointAt(maximumPrimaryUv);
                        GeoPoint maximumSecondaryPoint = edge.SecondaryFace.Surface.PointAt(maximumSecondaryUv);
                        Console.Error.WriteLine("[RoundEdges G1 trace] primary=" +
                            edge.PrimaryFace.Surface.GetType().Name +
                            " secondary=" + edge.SecondaryFace.Surface.GetType().Name +
                            " sample=" + maximumAngleSample.ToString() + "/" + (sampleCount + 1).ToString() +
                            " parameter=" + maximumAngleParameter.ToString("G17") +
                            " angle=" + maximumAngle.ToString("G17") +
                            " pointGap=" + (maximumPrimaryPoint | maximumSecondaryPoint).ToString("G17") +
                            " primaryUv=" + maximumPrimaryUv.ToString() +
                            " secondaryUv=" + maximumSecondaryUv.ToString() +
                            " primaryNormal=" + maximumPrimaryNormalForTrace.ToString() +
                            " secondaryNormal=" + maximumSecondaryNormalForTrace.ToString());
                        Console.Error.WriteLine("[RoundEdges G1 short] " +
                            edge.PrimaryFace.Surface.GetType().Name + "/" +
                            edge.SecondaryFace.Surface.GetType().Name +
                            " sample=" + maximumAngleSample.ToString() +
                            " angle=" + maximumAngle.ToString("G17"));
                    }
                    // The first edge to reach this point decides the result, in either direction.
                    if (maximumAngle <= maximumTangentPlaneAngleDegrees)
                    {
                        return true;
                    }
                    reason = "tangent-plane angle=" + maximumAngle.ToString("G17") +
                        " degrees, limit=" + maximumTangentPlaneAngleDegrees.ToString("G17");
                    return false;
                }
            }

            // A reason recorded by a degenerate normal is kept. Otherwise no edge qualified.
            reason = reason ?? "no two-face shared boundary for G1 check";
            return false;
        }

        /// <summary>
        /// Runs the exact-boundary scan and then the tangent-plane scan on the same shell. The
        /// failure reason is prefixed with the stage that rejected it.
        /// </summary>
        private static bool IxviToValidateSharedTransitionBoundary(
            Shell shell,
            ICurve exactCurve,
            double curveTolerance,
            double maximumTangentPlaneAngleDegrees,
            out double primaryResidual,
            out double secondaryResidual,
            out double measuredMaximumAngleDegrees,
            out string reason)
        {
            // Set first because a failed exact stage returns before the G1 stage can assign the
            // angle.
            measuredMaximumAngleDegrees = double.MaxValue;
            if (!IxviToHasSharedExactBoundary(
                    shell, exactCurve, curveTolerance, out primaryResidual, out secondaryResidual, out reason))
            {
                reason = "exact boundary: " + reason;
                return false;
            }
            if (!IxviToHasSharedG1Boundary(
                    shell,
                    exactCurve,
                    curveTolerance,
                    maximumTangentPlaneAngleDegrees,
                    out measuredMaximumAngleDegrees,
                    out reason))
            {
                reason = "G1 boundary: " + reason;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Projects the point to uv and shifts it into the face's periodic domain. It rejects the
        /// point if the surface point at that uv is farther than precision, then tests containment
        /// in the face area. Any exception counts as not contained.
        /// </summary>
        private static bool FaceContainsPoint3D(Face face, GeoPoint point, double precision)
        {
            if (face == null)
            {
                return false;
            }
            try
            {
                GeoPoint2D uv = face.Surface.PositionOf(point);
                SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, ref uv);
                if ((face.Surface.PointAt(uv) | point) > precision)
                {
                    return false;
                }
                return face.Area.Contains(uv, true);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Groups cut shapes by face, creating each face's list on first use. Null faces or shapes
        /// are ignored, and the same shape added twice appears twice.
        /// </summary>
        private static void AddCutShape(Dictionary<Face, List<SimpleShape>> cutsByFace, Face face, SimpleShape cutShape)
        {
            if (face == null || cutShape == null)
            {
                return;
            }
            List<SimpleShape> cuts;
            if (!cutsByFace.TryGetValue(face, out cuts))
            {
                cuts = new List<SimpleShape>();
                cutsByFace[face] = cuts;
            }
            cuts.Add(cutShape);
        }

        /// <summary>
        /// Rebuilds a face's 2D area with the uv image of exactBoundary replacing the stored
        /// segment whose 3D endpoints match storedBoundary. The replacement is oriented, placed in
        /// the periodic span and checked against the 3D curve. Its neighbours are then snapped to
        /// it, and the outline and holes are rebuilt into a new SimpleShape while face.Area is left
        /// unchanged.
        /// </summary>
        private static bool IxviToTryHealFaceBoundaryAreaForOperation(
            Face face,
            Edge storedBoundary,
            ICurve exactBoundary,
            double tolerance,
            out SimpleShape healedArea,
            out string reason)
        {
            healedArea = null;
            reason = null;
            // Tolerance must be finite and positive, since every later test compares errors
            // against it.
            if (face?.Surface == null || face.Area == null || storedBoundary?.Curve3D == null ||
                exactBoundary == null || !double.IsFinite(tolerance) || tolerance <= 0d)
            {
                reason = "invalid face, stored boundary, exact boundary, or tolerance";
                return false;
            }

            try
            {
                ICurve2D exactUv = null;
                // The surface's own pcurve from a dual-surface curve is preferred and cloned, so
                // later Reverse calls do not change it. Projection is the fallback.
                if (exactBoundary is IDualSurfaceCurve dual)
                {
                    exactUv = dual.GetCurveOnSurface(face.Surface)?.Clone();
                }
                if (exactUv == null)
                {
                    exactUv = face.Surface.GetProjectedCurve(exactBoundary, 0.0);
                }
                if (exactUv == null)
                {
                    reason = "exact boundary projection failed";
                    return false;
                }

                // Index 0 is the outline and hole h sits at index h + 1. Cloned segments let the
                // cycle be edited without touching face.Area.
                var cycles = new List<ICurve2D[]>();
                cycles.Add(face.Area.Outline.GetClonedSegments());
                for (int h = 0; h < face.Area.NumHoles; h++)
                {
                    cycles.Add(face.Area.Hole(h).GetClonedSegments());
                }

                int cycleIndex = -1;
                int segmentIndex = -1;
                double closestEndpointError = double.MaxValue;
                for (int c = 0; c < cycles.Count; c++)
                {
                    ICurve2D[] cycle = cycles[c];
                    for (int s = 0; s < cycle.Length; s++)
                    {
                        ICurve2D stored = cycle[s];
                        if (stored == null)
                        {
                            continue;
                        }
                        // Each stored segment is lifted to 3D and its endpoints are compared with
                        // the stored boundary's in both directions. The better direction gives its
                        // score.
                        GeoPoint start = face.Surface.PointAt(stored.StartPoint);
                        GeoPoint end = face.Surface.PointAt(stored.EndPoint);
                        double forwardError = Math.Max(
                            start | storedBoundary.Curve3D.StartPoint,
                            end | storedBoundary.Curve3D.EndPoint);
                        double reversedError = Math.Max(
                            start | storedBoundary.Curve3D.EndPoint,
                            end | storedBoundary.Curve3D.StartPoint);
                        double candidateError = Math.Min(forwardError, reversedError);
                        // The negated test also accepts a NaN score, and a NaN that stays selected
                        // is rejected by the finiteness check below. Among equal scores the first
                        // segment is kept.
                        if (!(candidateError >= closestEndpointError))
                        {
                            closestEndpointError = candidateError;
                            cycleIndex = c;
                            segmentIndex = s;
                        }
                    }
                }
                if (cycleIndex < 0 || segmentIndex < 0 || !double.IsFinite(closestEndpointError) ||
                    closestEndpointError > tolerance)
                {
                    reason = "stored boundary pcurve not found endpoint-error=" +
                        closestEndpointError.ToString("G17") + " tolerance=" + tolerance.ToString("G17");
                    return false;
                }

                ICurve2D[] repairedCycle = cycles[cycleIndex];
                ICurve2D replacement = exactUv;
                // Replace the exact B-Rep boundary used by the subsequent SimpleShape operation.
                ICurve storedExact = exactBoundary.Clone();
                if (storedExact == null)
                {
                    reason = "exact boundary clone failed";
                    return false;
                }
                GeoPoint replacementStart = face.Surface.PointAt(replacement.StartPoint);
                GeoPoint replacementEnd = face.Surface.PointAt(replacement.EndPoint);
                // First orient the uv replacement like the exact 3D curve, using summed endpoint
                // distances. For example, a forward sum of 2.0 and a reversed sum of 0.0 reverses
                // it.
                double forwardEndpoint =
                    (replacementStart | storedExact.StartPoint) +
                    (replacementEnd | storedExact.EndPoint);
                double reversedEndpoint =
                    (replacementStart | storedExact.EndPoint) +
                    (replacementEnd | storedExact.StartPoint);
                if (reversedEndpoint < forwardEndpoint)
                {
                    replacement.Reverse();
                }
                GeoPoint orientedReplacementStart = face.Surface.PointAt(replacement.StartPoint);
                GeoPoint orientedReplacementEnd = face.Surface.PointAt(replacement.EndPoint);
                GeoPoint oldStart = face.Surface.PointAt(repairedCycle[segmentIndex].StartPoint);
                GeoPoint oldEnd = face.Surface.PointAt(repairedCycle[segmentIndex].EndPoint);
                // Then align the replacement with the old segment's direction in the cycle. Both
                // curves are reversed together so their correspondence for the residual check is
                // kept.
                double forwardExchangeCost =
                    (orientedReplacementStart | oldStart) + (orientedReplacementEnd | oldEnd);
                double reversedExchangeCost =
                    (orientedReplacementStart | oldEnd) + (orientedReplacementEnd | oldStart);
                if (reversedExchangeCost < forwardExchangeCost)
                {
                    replacement.Reverse();
                    storedExact.Reverse();
                }
                try
                {
                    // Shifts the replacement into the periodic span of the old segment's start, so
                    // it joins its neighbours in uv and not one period away.
                    SurfaceHelper.AdjustPeriodicStartPoint(
                        face.Surface,
                        repairedCycle[segmentIndex].StartPoint,
                        replacement);
                }
                catch
                {
                    // Periodicity adjustment is a best-effort representation step; the subsequent
                    // exact-area construction and final edge-connection checks decide validity.
                }
                // Measures how far the surface image of the uv replacement strays from the exact
                // 3D curve.
                double boundaryCurveResidual = IxviToCurvePCurveResidual(
                    storedExact, replacement, face.Surface);
                if (!double.IsFinite(boundaryCurveResidual) || boundaryCurveResidual > tolerance)
                {
                    reason = "exact boundary pcurve residual=" + boundaryCurveResidual.ToString("G17") +
                        " tolerance=" + tolerance.ToString("G17");
                    return false;
                }
                // Neighbour indices wrap around the cycle. With four segments and segment 0
                // replaced, the previous is 3 and the next is 1.
                int previousIndex = (segmentIndex + repairedCycle.Length - 1) % repairedCycle.Length;
                int nextIndex = (segmentIndex + 1) % repairedCycle.Length;
                double previousEndpointError = face.Surface.PointAt(repairedCycle[previousIndex].EndPoint) |
                    face.Surface.PointAt(replacement.StartPoint);
                double nextEndpointError = face.Surface.PointAt(repairedCycle[nextIndex].StartPoint) |
                    face.Surface.PointAt(replacement.EndPoint);
                // The 3D gaps to both neighbours must be within tolerance before the uv endpoints
                // are forced to meet.
                if (!double.IsFinite(previousEndpointError) || !double.IsFinite(nextEndpointError) ||
                    previousEndpointError > tolerance || nextEndpointError > tolerance)
                {
                    reason = "exact boundary endpoint repair exceeds tolerance previous=" +
                        previousEndpointError.ToString("G17") + " next=" + nextEndpointError.ToString("G17") +
                        " tolerance=" + tolerance.ToString("G17");
                    return false;
                }

                // The neighbours are snapped to the replacement's uv endpoints so the rebuilt
                // cycle closes exactly.
                repairedCycle[previousIndex].EndPoint = replacement.StartPoint;
                repairedCycle[segmentIndex] = replacement;
                repairedCycle[nextIndex].StartPoint = replacement.EndPoint;

                // Outline and holes are rebuilt from the edited cycles. Any border that cannot be
                // built fails the heal, and the hole index is reported.
                Border healedOutline = Border.FromOrientedList(cycles[0], true);
                if (healedOutline == null)
                {
                    reason = "healed outline construction failed";
                    return false;
                }
                Border[] healedHoles = new Border[face.Area.NumHoles];
                for (int h = 0; h < healedHoles.Length; h++)
                {
                    healedHoles[h] = Border.FromOrientedList(cycles[h + 1], true);
                    if (healedHoles[h] == null)
                    {
                        reason = "healed hole construction failed index=" + h.ToString();
                        return false;
                    }
                }
                healedArea = new SimpleShape(healedOutline, healedHoles);
                // An empty rebuilt area is rejected, so callers never get an unusable area.
                if (healedArea == null || healedArea.Empty)
                {
                    reason = "healed face area is empty";
                    healedArea = null;
                    return false;
                }
                return true;
            }
            catch (Exception exception)
            {
                reason = "face boundary healing failed " + exception.GetType().Name + ": " + exception.Message;
                healedArea = null;
                return false;
            }
        }

        /// <summary>
        /// Passes false for the extra boolean of the longer overload and forwards every other
        /// argument unchanged.
        /// </summary>
        private static bool IxviToTryReplaceFaceCornerAreaForOperation(
            Face face,
            SimpleShape sourceArea,
            Edge commonStoredBoundary,
            Edge otherStoredBoundary,
            GeoPoint oldCorner,
            GeoPoint commonNewPoint,
            GeoPoint otherNewPoint,
            ICurve exactNewBoundary,
            double tolerance,
            out SimpleShape rebuiltArea,
            out string reason)
        {
            return IxviToTryReplaceFaceCornerAreaForOperation(
                face,
                sourceArea,
                commonStoredBoundary,
                otherStoredBoundary,
                oldCorner,
                commonNewPoint,
                otherNewPoint,
                exactNewBoundary,
                tolerance,
                false,
                out rebuiltArea,
                out reason);
        }
    }
}
