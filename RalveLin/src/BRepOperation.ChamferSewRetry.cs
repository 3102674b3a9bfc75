/*
 * Sews lists of faces into one closed shell for chamfer and fillet operations, and builds offset
 * paths from closed chains of line and arc edges on a plane. SewChamferFacesForIxviTo tries
 * several strategies in turn and returns the first shell that checks as closed; which strategies
 * run depends on the diagnostic name and the edgesAreUnambiguous flag. The strategies are:
 * connecting open edges on cloned faces, sharing pcurves and merging edges by stored pcurves on
 * the input faces, general sewing with a pocket recombination step, and a last connection retry.
 * The merging stage changes the input faces in place, so later stages see those merges. For the
 * chain helpers, segments are built per edge, linked end to start into a closed loop, and then
 * turned into offset lines and arcs that are joined into one path.
 */
using System;
using System.Collections.Generic;
using MathNet.Numerics.LinearAlgebra.Double;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Formatters.Binary;
using System.Linq;
using System.Text.Json;
using System.Xml.Serialization;
using System.Drawing;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
        /// <summary>
        /// Returns edges of the given faces whose primary face is in the set but whose secondary
        /// face is null or lies outside the set, reading topology only and changing nothing. Edges
        /// are gathered into a HashSet, so an edge reached from two faces is reported at most once.
        /// Null or empty input gives an empty list.
        /// </summary>
        private static System.Collections.Generic.List<Edge> CollectOpenEdgesNonMutatingForIxviTo(RalveLin.GeoObject.Face[] faces)
        {
            System.Collections.Generic.List<Edge> openEdges = new System.Collections.Generic.List<Edge>();
            if (faces == null || faces.Length == 0)
            {
                return openEdges;
            }
            // The face set makes membership checks cheap; an edge whose partner face belongs to
            // some other body counts as open here.
            System.Collections.Generic.HashSet<RalveLin.GeoObject.Face> faceSet = new System.Collections.Generic.HashSet<RalveLin.GeoObject.Face>(faces);
            System.Collections.Generic.HashSet<Edge> uniqueEdges = new System.Collections.Generic.HashSet<Edge>();
            for (int i = 0; i < faces.Length; i++)
            {
                RalveLin.GeoObject.Face face = faces[i];
                if (face == null)
                {
                    continue;
                }
                // A face whose AllEdges throws is skipped silently and contributes no edges.
                try
                {
                    Edge[] faceEdges = face.AllEdges;
                    foreach (Edge edge in faceEdges)
                    {
                        if (edge != null)
                        {
                            uniqueEdges.Add(edge);
                        }
                    }
                }
                catch
                {
                }
            }
            foreach (Edge edge in uniqueEdges)
            {
                // Edges whose primary face lies outside the set are skipped even when their
                // secondary face is inside, so only edges owned by these faces are reported.
                if (edge == null || edge.PrimaryFace == null || !faceSet.Contains(edge.PrimaryFace))
                {
                    continue;
                }
                if (edge.SecondaryFace == null || !faceSet.Contains(edge.SecondaryFace))
                {
                    openEdges.Add(edge);
                }
            }
            return openEdges;
        }

        /// <summary>
        /// Ranks an edge by the runtime class name of its primary face's surface; when two open
        /// edges are merged, the higher-ranked one survives and the other is replaced. For example,
        /// an edge on a NurbsSurface (100) is kept over one on a PlaneSurface (10). Any other class
        /// name gets 50, and a missing face or surface gets 0. Matching uses the exact class name,
        /// so a subclass with a different name also gets 50.
        /// </summary>
        private static int OpenEdgeKeepPriorityForIxviTo(Edge edge)
        {
            RalveLin.GeoObject.ISurface surface = edge?.PrimaryFace?.Surface;
            if (surface == null)
            {
                return 0;
            }
            string surfaceTypeName = surface.GetType().Name;
            if (surfaceTypeName == "NurbsSurface")
            {
                return 100;
            }
            if (surfaceTypeName == "OffsetSurface")
            {
                return 90;
            }
            if (surfaceTypeName == "GeneralSweptCurve")
            {
                return 80;
            }
            if (surfaceTypeName == "SurfaceOfLinearExtrusion")
            {
                return 75;
            }
            if (surfaceTypeName == "CylindricalSurface" || surfaceTypeName == "ConicalSurface" || surfaceTypeName == "ToroidalSurface")
            {
                return 70;
            }
            if (surfaceTypeName == "PlaneSurface")
            {
                return 10;
            }
            return 50;
        }

        /// <summary>
        /// Pairs up open edges that lie on different faces and coincide, merging each pair into one
        /// edge shared by two faces. It runs up to four passes. Each pass collects the open edges
        /// again, scores candidate pairs, and connects them greedily from the lowest score, using
        /// each edge at most once per pass. Returns the total number of pairs merged; the faces are
        /// changed in place.
        /// </summary>
        private static int ConnectOpenEdgesByStoredPCurvesForIxviTo(System.Collections.Generic.List<RalveLin.GeoObject.Face> faces, double endpointTolerance, double curveTolerance, bool trace, string diagnosticName)
        {
            if (faces == null || faces.Count == 0)
            {
                return 0;
            }
            RalveLin.GeoObject.Face[] faceArray = faces.ToArray();
            int totalConnected = 0;
            // Later passes can pick up pairs that an earlier pass skipped because one of their
            // edges had already been taken by a better pair in that pass.
            for (int pass = 0; pass < 4; pass++)
            {
                System.Collections.Generic.List<Edge> openEdges = CollectOpenEdgesNonMutatingForIxviTo(faceArray);
                if (openEdges.Count == 0)
                {
                    break;
                }
                System.Collections.Generic.List<(double score, int i, int j, bool oppositeOrientation)> candidates =
                    new System.Collections.Generic.List<(double score, int i, int j, bool oppositeOrientation)>();
                for (int i = 0; i < openEdges.Count; i++)
                {
                    Edge edgeA = openEdges[i];
                    // edgeA needs both vertices and a 3D curve because its endpoints and curve
                    // samples are compared below.
                    if (edgeA == null || edgeA.PrimaryFace == null || edgeA.SecondaryFace != null || edgeA.Vertex1 == null || edgeA.Vertex2 == null || edgeA.Curve3D == null)
                    {
                        continue;
                    }
                    for (int j = i + 1; j < openEdges.Count; j++)
                    {
                        Edge edgeB = openEdges[j];
                        // Two edges on the same face are never paired, so a face is not sewn to
                        // itself.
                        if (edgeB == null || edgeB.PrimaryFace == null || edgeB.SecondaryFace != null || ReferenceEquals(edgeB.PrimaryFace, edgeA.PrimaryFace))
                        {
                            continue;
                        }
                        if (edgeB.Vertex1 == null || edgeB.Vertex2 == null || edgeB.Curve3D == null)
                        {
                            continue;
                        }
                        // The | operator between two positions gives their distance. Both endpoint
                        // pairings are summed; for example, A from (0,0,0) to (1,0,0) and B from
                        // (1,0,0) to (0,0,0) give 2 for the direct pairing and 0 for the opposite
                        // one, so opposite orientation is chosen with an endpoint distance of 0.
                        double directDistance = (edgeA.Vertex1.Position | edgeB.Vertex1.Position) + (edgeA.Vertex2.Position | edgeB.Vertex2.Position);
                        double oppositeDistance = (edgeA.Vertex1.Position | edgeB.Vertex2.Position) + (edgeA.Vertex2.Position | edgeB.Vertex1.Position);
                        bool oppositeOrientation = oppositeDistance < directDistance;
                        double endpointDistance = oppositeOrientation ? oppositeDistance : directDistance;
                        // endpointTolerance bounds the sum of both endpoint gaps, not each gap on
                        // its own.
                        if (endpointDistance > endpointTolerance)
                        {
                            continue;
                        }
                        double checkedCurveDistance = 0.0;
                        // Samples each curve at a quarter, a half and three quarters of its
                        // parameter. For opposite orientation B is sampled at 1-t, so the same
                        // physical points are compared when both curves run over [0,1].
                        double[] ts = new double[] { 0.25, 0.50, 0.75 };
                        bool curveOk = true;
                        for (int k = 0; k < ts.Length; k++)
                        {
                            double t = ts[k];
                            double otherT = oppositeOrientation ? (1.0 - t) : t;
                            double curveDistance = double.MaxValue;
                            // If PointAt throws, the distance stays at double.MaxValue, which
                            // exceeds any finite tolerance and rejects the pair.
                            try
                            {
                                curveDistance = edgeA.Curve3D.PointAt(t) | edgeB.Curve3D.PointAt(otherT);
                            }
                            catch
                            {
                            }
                            if (curveDistance > curveTolerance)
                            {
                                curveOk = false;
                                break;
                            }
                            // Only the largest sampled gap enters the score.
                            checkedCurveDistance = Math.Max(checkedCurveDistance, curveDistance);
                        }
                        if (!curveOk)
                        {
                            continue;
                        }
                        // The score is the endpoint gap sum plus the largest sampled curve gap;
                        // for example, an endpoint sum of 1e-7 and a largest sample of 3e-7 give
                        // 4e-7.
                        candidates.Add((endpointDistance + checkedCurveDistance, i, j, oppositeOrientation));
                    }
                }
                if (candidates.Count == 0)
                {
                    break;
                }
                // Sorts ascending so the closest pairs are merged first; List.Sort is not stable,
                // so pairs with equal scores have no fixed order.
                candidates.Sort(delegate((double score, int i, int j, bool oppositeOrientation) left, (double score, int i, int j, bool oppositeOrientation) right)
                {
                    return left.score.CompareTo(right.score);
                });
                // used is indexed by position in openEdges, so an edge joins at most one pair per
                // pass.
                bool[] used = new bool[openEdges.Count];
                int pairsConnected = 0;
                for (int cIndex = 0; cIndex < candidates.Count; cIndex++)
                {
                    (double score, int i, int j, bool oppositeOrientation) candidate = candidates[cIndex];
                    double distance = candidate.score;
                    int i = candidate.i;
                    int j = candidate.j;
                    bool oppositeOrientation = candidate.oppositeOrientation;
                    if (used[i] || used[j])
                    {
                        continue;
                    }
                    Edge edgeA = openEdges[i];
                    Edge edgeB = openEdges[j];
                    // Checks again because a merge made earlier in this pass may already have
                    // given one of these edges a secondary face.
                    if (edgeA == null || edgeB == null || edgeA.SecondaryFace != null || edgeB.SecondaryFace != null || edgeA.PrimaryFace == null || edgeB.PrimaryFace == null)
                    {
                        continue;
                    }
                    // After the swap, edgeA is the edge that survives and edgeB is the edge that
                    // is replaced. The indices i and j still refer to the original positions.
                    if (OpenEdgeKeepPriorityForIxviTo(edgeB) > OpenEdgeKeepPriorityForIxviTo(edgeA))
                    {
                        Edge swapEdge = edgeA;
                        edgeA = edgeB;
                        edgeB = swapEdge;
                    }
                    try
                    {
                        RalveLin.GeoObject.Face attachFace = edgeB.PrimaryFace;
                        // Copies edgeB's parameter curve on its own face so that edgeA can carry
                        // it as its secondary-side pcurve; without such a pcurve the pair is
                        // skipped.
                        ICurve2D secondaryPCurve = edgeB.Curve2D(attachFace)?.Clone() as ICurve2D;
                        if (secondaryPCurve == null)
                        {
                            continue;
                        }
                        bool secondaryForward = edgeB.Forward(attachFace);
                        // When the edges run opposite ways, the attached face's orientation flag
                        // is flipped, so that face still traverses the surviving edge the same way
                        // it traversed the replaced one.
                        bool targetSecondaryForward = oppositeOrientation ? !secondaryForward : secondaryForward;
                        edgeA.SetSecondary(attachFace, secondaryPCurve, targetSecondaryForward);
                        // If the face loop cannot swap edgeB for edgeA, the secondary face just
                        // attached is removed again and edgeA stays open.
                        if (!attachFace.IxviToReplaceBoundaryEdgeReference(edgeB, edgeA))
                        {
                            edgeA.RemoveSecondaryFace();
                            continue;
                        }
                        try
                        {
                            // Detaches the replaced edge from its vertices so their edge lists no
                            // longer refer to it; failures here are ignored and do not undo the
                            // merge.
                            edgeB.Vertex1?.RemoveEdge(edgeB);
                            edgeB.Vertex2?.RemoveEdge(edgeB);
                        }
                        catch
                        {
                        }
                        // Both original positions are marked, whichever edge was kept after the
                        // swap.
                        used[i] = true;
                        used[j] = true;
                        pairsConnected++;
                        if (trace)
                        {
                            try
                            {
                                Console.Error.WriteLine("[RoundEdges existing-chain] sew " + diagnosticName + " safe-connect pass=" + pass + " score=" + distance.ToString("G17") + " opposite=" + oppositeOrientation + " keep=" + (edgeA.Curve3D?.GetType().Name ?? "<null>") + "/" + (edgeA.PrimaryFace?.Surface?.GetType().Name ?? "<null>") + " replace=" + (edgeB.Curve3D?.GetType().Name ?? "<null>") + "/" + (edgeB.PrimaryFace?.Surface?.GetType().Name ?? "<null>") + " attached=" + (attachFace?.Surface?.GetType().Name ?? "<null>"));
                            }
                            catch
                            {
                            }
                        }
                    }
                    catch
                    {
                    }
                }
                // A pass with no merges ends the loop, since the next pass would find the same
                // open edges and candidates.
                if (pairsConnected == 0)
                {
                    break;
                }
                totalConnected += pairsConnected;
            }
            return totalConnected;
        }

        /// <summary>
        /// Sews the given faces into one closed shell, trying several strategies in order and
        /// returning the first that succeeds, or null if none does. Which strategies run depends on
        /// diagnosticName and edgesAreUnambiguous. Exceptions inside a stage are swallowed and the
        /// next stage runs; an exception that escapes to the outer handler returns null.
        /// </summary>
        private static RalveLin.GeoObject.Shell SewChamferFacesForIxviTo(System.Collections.Generic.List<RalveLin.GeoObject.Face> faces, string diagnosticName, bool edgesAreUnambiguous = false)
        {
            if (faces == null || faces.Count == 0)
            {
                return null;
            }
            try
            {
                // Tracing is off unless IXVITO_TRACE_FILLET_EXISTING_CHAIN is "1" or "true" in any
                // case. The delegate reads the flag each time it is called, so the value set just
                // below takes effect.
                bool traceExistingChain = false;
                Action<string> traceSew = delegate(string message)
                {
                    if (!traceExistingChain)
                    {
                        return;
                    }
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] sew " + diagnosticName + " " + message);
                    }
                    catch
                    {
                    }
                };
                try
                {
                    string traceValue = Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_CHAIN");
                    traceExistingChain = traceValue == "1" || string.Equals(traceValue, "true", StringComparison.OrdinalIgnoreCase);
                }
                catch
                {
                }
                // In the wedge case the faces are cloned first, so this attempt does not change
                // the input faces used by later stages. If any clone fails, the whole attempt is
                // skipped.
                if (diagnosticName == "IxviTo ConvexFilletAdaptiveCutWedge")
                {
                    try
                    {
                        System.Collections.Generic.List<RalveLin.GeoObject.Face> directFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
                        for (int i = 0; i < faces.Count; i++)
                        {
                            RalveLin.GeoObject.Face directFace = faces[i]?.Clone() as RalveLin.GeoObject.Face;
                            if (directFace != null)
                            {
                                directFaces.Add(directFace);
                            }
                        }
                        if (directFaces.Count == faces.Count)
                        {
                            // The shell is built on the clones, with true as the second argument.
                            RalveLin.GeoObject.Shell directShell = RalveLin.GeoObject.Shell.MakeShell(directFaces.ToArray(), true);
                            if (directShell != null)
                            {
                                // The tolerance is the larger of 10000 times eps and 1e-6, so it
                                // never drops below 1e-6.
                                double directTolerance = Math.Max(Precision.eps * 10000.0, 1e-6);
                                try
                                {
                                    directShell.TryConnectOpenEdges();
                                }
                                catch
                                {
                                }
                                // Each stronger step runs only while open edges remain. The first
                                // uses the base tolerance; the next two use best-pair matching
                                // with 100 times the tolerance and then 1000 or 100000 times it,
                                // with the last flag set to false and then true.
                                if (directShell.OpenEdges.Length > 0)
                                {
                                    TryConnectOpenEdgePairsWithTolerance(directShell, directTolerance, true, null, false, true, false);
                                }
                                if (directShell.OpenEdges.Length > 0)
                                {
                                    TryConnectBestOpenEdgePairsWithTolerance(directShell, directTolerance * 100.0, directTolerance * 1000.0, diagnosticName + " direct", false);
                                }
                                if (directShell.OpenEdges.Length > 0)
                                {
                                    TryConnectBestOpenEdgePairsWithTolerance(directShell, directTolerance * 100.0, directTolerance * 100000.0, diagnosticName + " direct", true);
                                }
                                // The shell is returned only if it is closed and passes
                                // CheckConsistency; otherwise control falls through to the later
                                // stages, which work on the original faces.
                                bool directClosed = false;
                                try
                                {
                                    directClosed = directShell.IsClosed && directShell.CheckConsistency();
                                }
                                catch
                                {
                                    directClosed = false;
                                }
                                if (directClosed)
                                {
                                    return directShell;
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                // This stage works directly on the input faces, so pcurve sharing and edge merges
                // made here stay on the faces even when it returns no shell.
                if (edgesAreUnambiguous)
                {
                    try
                    {
                        // The tolerance is at least max(1000 eps, 1e-6) and grows with model size.
                        // For example, a bounding box of size 50 gives 50 * 1e-7 = 5e-6, which is
                        // used whenever it is larger than the floor.
                        double directSewRetryTol = Math.Max(Precision.eps * 1000.0, 1e-6);
                        try
                        {
                            BoundingCube directBox = BoundingCube.EmptyBoundingCube;
                            int directIndex;
                            for (directIndex = 0; directIndex < faces.Count; directIndex++)
                            {
                                if (faces[directIndex] != null)
                                {
                                    directBox.MinMax(faces[directIndex].GetExtent(0.0));
                                }
                            }
                            // If the box stays empty because every face is null, the floor
                            // tolerance is kept.
                            if (!directBox.IsEmpty)
                            {
                                directSewRetryTol = Math.Max(directSewRetryTol, directBox.Size * 1e-7);
                            }
                        }
                        catch
                        {
                        }
                        // ExistingFilletAdaptiveLocal uses the restricted sharing mode unless
                        // IXVITO_BROAD_PCURVE_SHARE is set to "1" or "true".
                        bool safeSharedPCurveOnly = diagnosticName == "IxviTo ExistingFilletAdaptiveLocal";
                        try
                        {
                            string sharedModeValue = Environment.GetEnvironmentVariable("IXVITO_BROAD_PCURVE_SHARE");
                            if (sharedModeValue == "1" || string.Equals(sharedModeValue, "true", StringComparison.OrdinalIgnoreCase))
                            {
                                safeSharedPCurveOnly = false;
                            }
                        }
                        catch
                        {
                        }
                        // The result counts shared edges. Face vertices are re-synchronised from
                        // the pcurves only when it is positive, since sharing may have moved where
                        // edge ends lie on the faces.
                        int pcurveSewShared = TrySharePcurveAuthoritativeOpenEdgesForIxviTo(faces, directSewRetryTol, traceExistingChain, "[RoundEdges " + diagnosticName + "]", safeSharedPCurveOnly);
                        if (pcurveSewShared > 0)
                        {
                            traceSew("pcurve-authoritative shared=" + pcurveSewShared + " tolerance=" + directSewRetryTol.ToString("G17"));
                            // The sync tolerance is clamped to [eps, 1e-4]. For example, a retry
                            // tolerance of 5e-6 is used as is when eps is smaller, while 3e-4
                            // would be capped at 1e-4.
                            double pcurveSewSyncTol = Math.Min(Math.Max(directSewRetryTol, Precision.eps), 1e-4);
                            for (int directPcurveSyncIndex = 0; directPcurveSyncIndex < faces.Count; directPcurveSyncIndex++)
                            {
                                try
                                {
                                    BRepFaceLoopValidationReport directPcurveSyncReport;
                                    BRepFaceLoopValidator.TrySynchronizeFaceVerticesFromPCurves(faces[directPcurveSyncIndex], pcurveSewSyncTol, out _, out _, out directPcurveSyncReport);
                                }
                                catch
                                {
                                }
                            }
                        }
                        bool disableSafeTrimConnect = false;
                        try
                        {
                            string disableValue = Environment.GetEnvironmentVariable("IXVITO_DISABLE_SAFE_CONNECT");
                            disableSafeTrimConnect = disableValue == "1" || string.Equals(disableValue, "true", StringComparison.OrdinalIgnoreCase);
                        }
                        catch
                        {
                        }
                        // The safe connect step can be switched off with
                        // IXVITO_DISABLE_SAFE_CONNECT. The same tolerance bounds both the
                        // endpoint sum and the sampled curve gap.
                        int safeTrimConnected = disableSafeTrimConnect ? 0 : ConnectOpenEdgesByStoredPCurvesForIxviTo(faces, directSewRetryTol, directSewRetryTol, traceExistingChain, diagnosticName);
                        traceSew("safe connected=" + safeTrimConnected + " tolerance=" + directSewRetryTol.ToString("G17"));
                        // The shell is built over the same face objects that were merged above, so
                        // the open-edge counts below read the merged topology.
                        RalveLin.GeoObject.Shell directSharedShell = RalveLin.GeoObject.Shell.MakeShell(faces.ToArray(), false);
                        if (directSharedShell != null)
                        {
                            RalveLin.GeoObject.Face[] directSharedFaces = faces.ToArray();
                            // Counts open edges without changing the faces; the three out values
                            // break the count down and are used only in the trace line.
                            int directSharedOpenBefore = CountOpenEdgesNonMutatingForIxviTo(directSharedFaces, out int directSharedMissingSecondary, out int directSharedPrimaryOutside, out int directSharedSecondaryOutside);
                            bool directSharedClosed = false;
                            bool directSharedConsistent = false;
                            try
                            {
                                directSharedClosed = directSharedShell.IsClosed;
                                directSharedConsistent = directSharedClosed && directSharedShell.CheckConsistency();
                            }
                            catch
                            {
                                directSharedConsistent = false;
                            }
                            traceSew("direct shared closed=" + directSharedClosed + " consistent=" + directSharedConsistent + " nonMutatingOpen=" + directSharedOpenBefore + " missingSecondary=" + directSharedMissingSecondary + " primaryOutside=" + directSharedPrimaryOutside + " secondaryOutside=" + directSharedSecondaryOutside + " faces=" + directSharedShell.Faces.Length);
                            // Only a shell that is both closed and consistent is returned from
                            // this stage.
                            if (directSharedConsistent)
                            {
                                return directSharedShell;
                            }
                            if (traceExistingChain)
                            {
                                try
                                {
                                    System.Collections.Generic.List<Edge> traceDirectOpen = CollectOpenEdgesNonMutatingForIxviTo(directSharedFaces);
                                    // At most 16 open edges are traced, which keeps the output
                                    // bounded.
                                    int directOpenTraceLimit = Math.Min(traceDirectOpen.Count, 16);
                                    for (int directOpenTraceIndex = 0; directOpenTraceIndex < directOpenTraceLimit; directOpenTraceIndex++)
                                    {
                                        Edge openEdge = traceDirectOpen[directOpenTraceIndex];
                                        traceSew("direct open[" + directOpenTraceIndex + "] " + (openEdge?.Curve3D?.GetType().Name ?? "<null>") + " primary=" + (openEdge?.PrimaryFace?.Surface?.GetType().Name ?? "<null>") + " secondary=" + (openEdge?.SecondaryFace?.Surface?.GetType().Name ?? "<null>") + " start=" + (openEdge?.StartVertex(openEdge.PrimaryFace)?.Position.ToString() ?? "<null>") + " end=" + (openEdge?.EndVertex(openEdge.PrimaryFace)?.Position.ToString() ?? "<null>"));
                                    }
                                }
                                catch
                                {
                                }
                            }
                            // For the local fillet name, a failed shared shell ends the whole
                            // attempt with null instead of falling through to SewFaces.
                            if (diagnosticName == "IxviTo ExistingFilletAdaptiveLocal")
                            {
                                return null;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                // General sewing over the faces, which may by now carry merges from the previous
                // stage; it can return several shells.
                RalveLin.GeoObject.Shell[] directSewShells = RalveLin.GeoObject.Make3D.SewFaces(faces.ToArray(), edgesAreUnambiguous);
                // No shells from SewFaces ends the attempt with null and skips the pocket and
                // wedge fallbacks below.
                if (directSewShells == null || directSewShells.Length == 0)
                {
                    return null;
                }
                // In the pocket case with several shells, the faces of all the shells are cloned
                // into one list and built into a single shell. That shell is returned only if it
                // has no open edges and is closed.
                if (diagnosticName == "IxviTo PocketFilletOpenBoundary" && directSewShells.Length > 1)
                {
                    try
                    {
                        System.Collections.Generic.List<RalveLin.GeoObject.Face> combinedPocketFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
                        for (int pocketShellIndex = 0; pocketShellIndex < directSewShells.Length; pocketShellIndex++)
                        {
                            RalveLin.GeoObject.Shell pocketShellPart = directSewShells[pocketShellIndex];
                            if (pocketShellPart == null)
                            {
                                continue;
                            }
                            foreach (RalveLin.GeoObject.Face pocketFacePart in pocketShellPart.Faces)
                            {
                                RalveLin.GeoObject.Face pocketFaceClone = pocketFacePart.Clone() as RalveLin.GeoObject.Face;
                                if (pocketFaceClone != null)
                                {
                                    combinedPocketFaces.Add(pocketFaceClone);
                                }
                            }
                        }
                        if (combinedPocketFaces.Count > 0)
                        {
                            RalveLin.GeoObject.Shell combinedPocketShell = RalveLin.GeoObject.Shell.MakeShell(combinedPocketFaces.ToArray(), true);
                            try
                            {
                                combinedPocketShell.RecalcVertices();
                            }
                            catch
                            {
                            }
                            try
                            {
                                combinedPocketShell.AssertOutwardOrientation();
                            }
                            catch
                            {
                            }
                            // int.MaxValue makes a failed open-edge count look like an open shell,
                            // so the combined shell is not returned.
                            int combinedPocketOpenEdges = int.MaxValue;
                            try
                            {
                                combinedPocketOpenEdges = combinedPocketShell.OpenEdges.Length;
                            }
                            catch
                            {
                            }
                            if (combinedPocketOpenEdges == 0 && combinedPocketShell.IsClosed)
                            {
                                return combinedPocketShell;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                RalveLin.GeoObject.Shell closedDirectShell = null;
                // Picks the closed shell with the most faces, ignoring open shells; on a tie the
                // earliest is kept. For example, closed shells of 3 and 7 faces plus an open one
                // of 10 give the 7-face shell.
                for (int directSewShellIndex = 0; directSewShellIndex < directSewShells.Length; directSewShellIndex++)
                {
                    RalveLin.GeoObject.Shell shell = directSewShells[directSewShellIndex];
                    if (shell != null && shell.IsClosed && (closedDirectShell == null || shell.Faces.Length > closedDirectShell.Faces.Length))
                    {
                        closedDirectShell = shell;
                    }
                }
                if (closedDirectShell == null)
                {
                    // The wedge fallback repeats the connection sequence on the input faces,
                    // adding a second exact-pair step at 100 times the tolerance. It returns the
                    // shell as soon as no open edges remain and does not run the consistency check
                    // used in the first wedge stage.
                    if (diagnosticName == "IxviTo ConvexFilletAdaptiveCutWedge")
                    {
                        try
                        {
                            RalveLin.GeoObject.Shell connectedDirectShell = RalveLin.GeoObject.Shell.MakeShell(faces.ToArray(), true);
                            if (connectedDirectShell != null)
                            {
                                double connectedDirectTolerance = Math.Max(Precision.eps * 10000.0, 1e-6);
                                try
                                {
                                    connectedDirectShell.TryConnectOpenEdges();
                                }
                                catch
                                {
                                }
                                if (connectedDirectShell.OpenEdges.Length > 0)
                                {
                                    TryConnectOpenEdgePairsWithTolerance(connectedDirectShell, connectedDirectTolerance, true, null, false, true, false);
                                }
                                if (connectedDirectShell.OpenEdges.Length > 0)
                                {
                                    TryConnectOpenEdgePairsWithTolerance(connectedDirectShell, connectedDirectTolerance * 100.0, true, null, false, true, false);
                                }
                                if (connectedDirectShell.OpenEdges.Length > 0)
                                {
                                    TryConnectBestOpenEdgePairsWithTolerance(connectedDirectShell, connectedDirectTolerance * 100.0, connectedDirectTolerance * 1000.0, diagnosticName, false);
                                }
                                if (connectedDirectShell.OpenEdges.Length > 0)
                                {
                                    TryConnectBestOpenEdgePairsWithTolerance(connectedDirectShell, connectedDirectTolerance * 100.0, connectedDirectTolerance * 100000.0, diagnosticName, true);
                                }
                                if (connectedDirectShell.OpenEdges.Length == 0)
                                {
                                    try
                                    {
                                        connectedDirectShell.RecalcVertices();
                                    }
                                    catch
                                    {
                                    }
                                    try
                                    {
                                        connectedDirectShell.AssertOutwardOrientation();
                                    }
                                    catch
                                    {
                                    }
                                    return connectedDirectShell;
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                    return null;
                }
                // Vertices are recalculated and the orientation made outward before returning; a
                // failure in either step is ignored.
                try
                {
                    closedDirectShell.RecalcVertices();
                }
                catch
                {
                }
                try
                {
                    closedDirectShell.AssertOutwardOrientation();
                }
                catch
                {
                }
                return closedDirectShell;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the length of p1 - p2, or double.MaxValue if that throws, so a failed comparison
        /// counts as far apart.
        /// </summary>
        private static double DistanceForIxviToGeneral(GeoPoint p1, GeoPoint p2)
        {
            try
            {
                GeoVector delta = p1 - p2;
                return delta.Length;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Points count as equal when they are closer than 1000 eps; this tolerance drives all
        /// chain linking below.
        /// </summary>
        private static bool SamePointForIxviToGeneral(GeoPoint p1, GeoPoint p2)
        {
            return DistanceForIxviToGeneral(p1, p2) < Precision.eps * 1000.0;
        }

        /// <summary>
        /// Maps any angle into [0, 2π). C# % keeps the sign of the dividend, so -π/2 % 2π is -π/2,
        /// which becomes 3π/2 after adding 2π.
        /// </summary>
        private static double NormalizeAngle2PiForIxviToGeneral(double a)
        {
            double twoPi = Math.PI * 2.0;
            double v = a % twoPi;
            if (v < 0.0)
            {
                v += twoPi;
            }
            return v;
        }

        /// <summary>
        /// Gives the polar angle of p around center, measured along the plane's X and Y axes, in
        /// the range Atan2 returns; any component along the plane normal is ignored.
        /// </summary>
        private static double Angle2DForIxviToGeneral(Plane plane, GeoPoint center, GeoPoint p)
        {
            GeoVector v = p - center;
            return Math.Atan2(Dot(v, plane.DirectionY), Dot(v, plane.DirectionX));
        }

        /// <summary>
        /// Tests whether test lies on the arc that starts at start and sweeps by sweep, where a
        /// positive sweep is counter-clockwise and a negative one clockwise, with eps slack at both
        /// ends. For example, start 350°, sweep +20° and test 5° give d1 = 5 - 350 + 360 = 15°,
        /// which is inside.
        /// </summary>
        private static bool AngleInsideForwardForIxviToGeneral(double start, double sweep, double test)
        {
            double s = NormalizeAngle2PiForIxviToGeneral(start);
            double t = NormalizeAngle2PiForIxviToGeneral(test);
            if (sweep >= 0.0)
            {
                double d1 = t - s;
                if (d1 < 0.0)
                {
                    d1 += Math.PI * 2.0;
                }
                // For a non-negative sweep, d1 is the counter-clockwise distance from start to
                // test, in [0, 2π).
                return d1 >= -Precision.eps && d1 <= sweep + Precision.eps;
            }
            double d2 = s - t;
            if (d2 < 0.0)
            {
                d2 += Math.PI * 2.0;
            }
            return d2 >= -Precision.eps && d2 <= -sweep + Precision.eps;
        }

        /// <summary>
        /// Chooses between the counter-clockwise sweep from start to end and its clockwise
        /// complement, taking whichever contains mid. For example, start 0, end π/2 and mid π give
        /// a ccw sweep of π/2 that misses π and a cw sweep of -3π/2 that contains it, so -3π/2 is
        /// returned. If neither contains mid, the shorter way is returned.
        /// </summary>
        private static double GetSweepThroughMidForIxviToGeneral(double start, double end, double mid)
        {
            start = NormalizeAngle2PiForIxviToGeneral(start);
            end = NormalizeAngle2PiForIxviToGeneral(end);
            mid = NormalizeAngle2PiForIxviToGeneral(mid);
            double ccw = end - start;
            if (ccw < 0.0)
            {
                ccw += Math.PI * 2.0;
            }
            // cw reaches the same end clockwise; for example, a ccw of π/2 gives a cw of -3π/2.
            double cw = ccw - Math.PI * 2.0;
            if (AngleInsideForwardForIxviToGeneral(start, ccw, mid))
            {
                return ccw;
            }
            if (AngleInsideForwardForIxviToGeneral(start, cw, mid))
            {
                return cw;
            }
            return ccw <= Math.PI ? ccw : cw;
        }

        /// <summary>
        /// Builds a segment for one edge. Its endpoints follow the face's traversal direction when
        /// that is available, otherwise the edge's own vertex order, and its midpoint is the curve
        /// at parameter 0.5. Ellipse curves are marked as arcs, with the radius taken as the
        /// midpoint's distance from the center.
        /// </summary>
        private static bool TryCreateGeneralSegmentForIxviTo(RalveLin.GeoObject.Face primaryFace, Edge edge, out IxviToGeneralTangentSegment seg)
        {
            seg = null;
            if (primaryFace == null || edge == null || edge.Curve3D == null)
            {
                return false;
            }
            try
            {
                Vertex v0 = null;
                Vertex v1 = null;
                try
                {
                    v0 = edge.StartVertex(primaryFace);
                    v1 = edge.EndVertex(primaryFace);
                }
                catch
                {
                }
                // If either face-relative vertex is missing, or the lookup throws, both ends fall
                // back to the edge's own vertices together.
                if (v0 == null || v1 == null)
                {
                    v0 = edge.Vertex1;
                    v1 = edge.Vertex2;
                }
                if (v0 == null || v1 == null)
                {
                    return false;
                }
                seg = new IxviToGeneralTangentSegment();
                seg.Edge = edge;
                seg.StartPoint = v0.Position;
                seg.EndPoint = v1.Position;
                // The midpoint is used later to decide which way round an arc runs.
                seg.MidPoint = edge.Curve3D.PointAt(0.5);
                Ellipse arc = edge.Curve3D as Ellipse;
                if (arc != null)
                {
                    seg.IsArc = true;
                    seg.Center = arc.Center;
                    seg.Radius = (seg.MidPoint - arc.Center).Length;
                }
                else
                {
                    seg.IsArc = false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Copies a segment, swapping start and end when reverse is true. Edge, arc data and
        /// midpoint are copied unchanged; the midpoint stays valid because it lies on the curve
        /// whichever way it is read.
        /// </summary>
        private static IxviToGeneralTangentSegment CloneOrReverseGeneralSegmentForIxviTo(IxviToGeneralTangentSegment source, bool reverse)
        {
            if (source == null)
            {
                return null;
            }
            IxviToGeneralTangentSegment result = new IxviToGeneralTangentSegment();
            result.Edge = source.Edge;
            result.IsArc = source.IsArc;
            result.Center = source.Center;
            result.Radius = source.Radius;
            result.MidPoint = source.MidPoint;
            if (reverse)
            {
                result.StartPoint = source.EndPoint;
                result.EndPoint = source.StartPoint;
            }
            else
            {
                result.StartPoint = source.StartPoint;
                result.EndPoint = source.EndPoint;
            }
            return result;
        }

        /// <summary>
        /// Orders the edges into a closed chain. It starts from the first edge as given, then at
        /// each step takes the first unused segment whose start or end meets the current end point,
        /// reversing it in the second case. It fails if any edge cannot become a segment, the chain
        /// breaks, or the last end does not return to the first start. At least two edges are
        /// needed, and on failure ordered may hold a partial chain.
        /// </summary>
        private static bool TryOrderClosedGeneralTangentChainForIxviTo(RalveLin.GeoObject.Face primaryFace, Edge[] edges, out System.Collections.Generic.List<IxviToGeneralTangentSegment> ordered)
        {
            ordered = new System.Collections.Generic.List<IxviToGeneralTangentSegment>();
            if (primaryFace == null || edges == null || edges.Length < 2)
            {
                return false;
            }

            System.Collections.Generic.List<IxviToGeneralTangentSegment> unused = new System.Collections.Generic.List<IxviToGeneralTangentSegment>();
            for (int i = 0; i < edges.Length; i++)
            {
                IxviToGeneralTangentSegment seg;
                if (!TryCreateGeneralSegmentForIxviTo(primaryFace, edges[i], out seg))
                {
                    return false;
                }
                unused.Add(seg);
            }

            bool[] used = new bool[unused.Count];
            // The first edge keeps its given direction, which fixes the direction of the whole
            // chain.
            ordered.Add(CloneOrReverseGeneralSegmentForIxviTo(unused[0], false));
            used[0] = true;

            while (ordered.Count < unused.Count)
            {
                GeoPoint end = ordered[ordered.Count - 1].EndPoint;
                int bestIndex = -1;
                bool bestReverse = false;
                for (int i = 0; i < unused.Count; i++)
                {
                    if (used[i])
                    {
                        continue;
                    }
                    // The first match is taken, not the nearest, so where three or more segments
                    // meet at a point the choice depends on edge order.
                    if (SamePointForIxviToGeneral(end, unused[i].StartPoint))
                    {
                        bestIndex = i;
                        bestReverse = false;
                        break;
                    }
                    if (SamePointForIxviToGeneral(end, unused[i].EndPoint))
                    {
                        bestIndex = i;
                        bestReverse = true;
                        break;
                    }
                }
                if (bestIndex < 0)
                {
                    return false;
                }
                ordered.Add(CloneOrReverseGeneralSegmentForIxviTo(unused[bestIndex], bestReverse));
                used[bestIndex] = true;
            }

            // For example, three segments A→B, B→C and C→A close the chain because the last end
            // returns to A.
            if (!SamePointForIxviToGeneral(ordered[ordered.Count - 1].EndPoint, ordered[0].StartPoint))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Applies the shoelace formula to segment start points projected onto the plane's X and Y
        /// axes; a positive result means counter-clockwise in those axes. For example, the unit
        /// square (0,0),(1,0),(1,1),(0,1) gives a sum of 2 and an area of +1. Arcs contribute only
        /// their chords.
        /// </summary>
        private static double SignedAreaOnPlaneForIxviToGeneral(Plane plane, System.Collections.Generic.List<IxviToGeneralTangentSegment> ordered)
        {
            if (ordered == null || ordered.Count == 0)
            {
                return 0.0;
            }
            double sum = 0.0;
            for (int i = 0; i < ordered.Count; i++)
            {
                GeoPoint p0 = ordered[i].StartPoint;
                // Each start point is paired with the next segment's start, wrapping back to the
                // first.
                GeoPoint p1 = ordered[(i + 1) % ordered.Count].StartPoint;
                GeoVector d0 = p0 - plane.Location;
                GeoVector d1 = p1 - plane.Location;
                double x0 = Dot(d0, plane.DirectionX);
                double y0 = Dot(d0, plane.DirectionY);
                double x1 = Dot(d1, plane.DirectionX);
                double y1 = Dot(d1, plane.DirectionY);
                sum += x0 * y1 - x1 * y0;
            }
            return 0.5 * sum;
        }

        /// <summary>
        /// Returns a unit vector in the plane, perpendicular to the line. With ^ as the cross
        /// product it points to the left of the direction when ccw is true and to the right
        /// otherwise, which is the interior side of a loop run that way. A zero-length line gives
        /// the null vector.
        /// </summary>
        private static GeoVector InwardForLineForIxviToGeneral(Plane plane, GeoPoint start, GeoPoint end, bool ccw)
        {
            GeoVector dir = end - start;
            if (dir.IsNullVector())
            {
                return GeoVector.NullVector;
            }
            dir.Norm();
            GeoVector inward = ccw ? (plane.Normal ^ dir) : (dir ^ plane.Normal);
            if (inward.IsNullVector())
            {
                return GeoVector.NullVector;
            }
            inward.Norm();
            return inward;
        }

        /// <summary>
        /// Moves both ends by translate and by inwardOffset along inward, giving a parallel line
        /// shifted inward.
        /// </summary>
        private static ICurve MakeGeneralLineCurveForIxviTo(GeoPoint start, GeoPoint end, GeoVector translate, double inwardOffset, GeoVector inward)
        {
            Line line = Line.TwoPoints(start + translate + inwardOffset * inward, end + translate + inwardOffset * inward);
            return line;
        }

        /// <summary>
        /// Builds a concentric arc moved by translate, with the radius shrunk or grown by
        /// inwardOffset depending on which side the loop interior lies. It keeps the source start
        /// angle and uses the sweep that passes through the source midpoint. Returns null when the
        /// new radius is at most max(10000 eps, 5% of the radius).
        /// </summary>
        private static ICurve MakeGeneralArcCurveForIxviTo(Plane plane, IxviToGeneralTangentSegment seg, GeoVector translate, double inwardOffset, bool ccw)
        {
            GeoPoint center = seg.Center + translate;
            double start = Angle2DForIxviToGeneral(plane, seg.Center, seg.StartPoint);
            double end = Angle2DForIxviToGeneral(plane, seg.Center, seg.EndPoint);
            double mid = Angle2DForIxviToGeneral(plane, seg.Center, seg.MidPoint);
            double sweep = GetSweepThroughMidForIxviToGeneral(start, end, mid);
            double midAngle = start + sweep * 0.5;
            // Unit vector from the center toward the angular middle of the arc, in the plane.
            GeoVector radialOut = (Math.Cos(midAngle) * plane.DirectionX) + (Math.Sin(midAngle) * plane.DirectionY);
            if (radialOut.IsNullVector())
            {
                return null;
            }
            radialOut.Norm();
            GeoPoint midPoint = seg.Center + seg.Radius * radialOut;
            // desiredInward is the arc's tangent at its middle, flipped for clockwise sweeps so
            // that it follows the arc's direction of travel.
            GeoVector desiredInward = (plane.Normal ^ radialOut);
            if (sweep < 0.0)
            {
                desiredInward = -desiredInward;
            }
            if (desiredInward.IsNullVector())
            {
                return null;
            }
            desiredInward.Norm();
            // Turning the travel tangent by the same rule used for lines gives the interior side;
            // if that side faces the center, the radius shrinks.
            GeoVector chosenInward = ccw ? (plane.Normal ^ desiredInward) : (desiredInward ^ plane.Normal);
            if (chosenInward.IsNullVector())
            {
                return null;
            }
            chosenInward.Norm();
            double newRadius = seg.Radius;
            // A positive dot product means chosenInward points toward the center.
            if (Dot(chosenInward, seg.Center - midPoint) > 0.0)
            {
                newRadius = seg.Radius - inwardOffset;
            }
            else
            {
                newRadius = seg.Radius + inwardOffset;
            }
            // For example, radius 10, offset 2 and an interior facing the center give 8, above the
            // minimum of 0.5, so the arc is kept; an offset of 9.6 would give 0.4 and return null.
            double minRadius = Math.Max(Precision.eps * 10000.0, seg.Radius * 0.05);
            if (newRadius <= minRadius)
            {
                return null;
            }
            Ellipse arc = Ellipse.Construct();
            // The angles were measured from seg.Center along the original plane's axes and the new
            // plane uses the same axes, so the start angle puts the new arc's start on the same
            // ray from the center.
            arc.SetArcPlaneCenterRadiusAngles(new Plane(center, plane.DirectionX, plane.DirectionY), center, newRadius, start, sweep);
            return arc;
        }

        /// <summary>
        /// Builds one offset curve per ordered segment, lines through InwardForLine and arcs
        /// through MakeGeneralArcCurve, and joins them into a path in chain order. If any segment
        /// fails, the whole result is null.
        /// </summary>
        private static RalveLin.GeoObject.Path MakeGeneralTangentPathForIxviTo(Plane plane, System.Collections.Generic.List<IxviToGeneralTangentSegment> ordered, GeoVector translate, double inwardOffset, bool ccw)
        {
            if (ordered == null || ordered.Count == 0)
            {
                return null;
            }
            System.Collections.Generic.List<ICurve> curves = new System.Collections.Generic.List<ICurve>();
            for (int i = 0; i < ordered.Count; i++)
            {
                IxviToGeneralTangentSegment seg = ordered[i];
                if (seg.IsArc)
                {
                    ICurve arcCurve = MakeGeneralArcCurveForIxviTo(plane, seg, translate, inwardOffset, ccw);
                    if (arcCurve == null)
                    {
                        return null;
                    }
                    curves.Add(arcCurve);
                }
                else
                {
                    GeoVector inward = InwardForLineForIxviToGeneral(plane, seg.StartPoint, seg.EndPoint, ccw);
                    if (inward.IsNullVector())
                    {
                        return null;
                    }
                    curves.Add(MakeGeneralLineCurveForIxviTo(seg.StartPoint, seg.EndPoint, translate, inwardOffset, inward));
                }
            }
            RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
            path.Set(curves.ToArray());
            return path;
        }
    }
}
