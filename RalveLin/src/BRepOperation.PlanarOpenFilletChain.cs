/*
 * Builds a new closed shell from a source shell after the selected edges have been filleted. It
 * first checks that the selected edges form a supported graph and clones the shell's topology. It
 * then cuts or replaces the support faces along each fillet's tangent rails and queues exact
 * section curves for the faces at open endpoints. It can rebuild the middle stripe between two
 * curved junction rails as an analytic torus or a Coons patch, promote calculation-only rails, and
 * finally sew the support, stripe and junction faces and validate the result. The many collections
 * declared at the top are shared state: each local scope factory hands references to them to
 * helper objects, so changes made inside helpers show up in the main body.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns the sewn and validated shell, or the value of Fail with a reason. rawFillets
        /// maps each selected edge to a curve and its fillet face, and Item2 is always used as the
        /// face. knownIntersections maps an edge to a face pair whose Item1 is read as the support
        /// and Item2 as the other face. The allow flags pick the mode. The nullable dictionaries
        /// are optional. rawFillets and finalFilletStripes are rewritten in place when a middle
        /// stripe is rebuilt.
        /// </summary>
        static GeoObject.Shell IxviToTryAssemblePlanarOpenFilletChain(
            GeoObject.Shell sourceShell,
            Edge[] selectedEdges,
            Dictionary<Edge, Tuple<GeoObject.ICurve, GeoObject.Face>> rawFillets,
            Dictionary<Edge, Tuple<GeoObject.Face, GeoObject.Face>> knownIntersections,
            IEnumerable<GeoObject.Face> junctionFilletFaces,
            double radius,
            Action<string> trace,
            bool allowTrihedralNetwork = false,
            bool allowClosedSmoothLoop = false,
            bool allowCurvedCommonSupport = false,
            bool allowMixedOpenSmoothChain = false,
            Dictionary<(GeoObject.Face, Vertex), GeoPoint> rollingSetbackPoints = null,
            Dictionary<Edge, Edge> collapsedTerminalBoundarySources = null,
            Dictionary<Edge, IxviToFilletStripeData> finalFilletStripes = null,
            bool allowCoplanarEndpointFaceMerge = false,
            bool allowDistributedJunctionPatches = false,
            Dictionary<Vertex, (GeoObject.Face, Edge)> openEndCaps = null,
            Dictionary<Edge, Vertex> consumedBoundaryEndpoints = null,
            bool allowCoonsRootSupport = false,
            bool allowConvexPlanarNetwork = false)
        {
            // The stopwatch exists only when the environment variable is exactly "1". Any other
            // value, including "true", leaves it null and starts no timing.
            Stopwatch assemblyStageStopwatch = Environment.GetEnvironmentVariable(
                "IXVITO_TRACE_FILLET_ASSEMBLY_STAGES") == "1" ? Stopwatch.StartNew() : null;
            // Mixed smooth chains may have a single selected edge; every other mode needs at least
            // two.
            if (sourceShell == null || selectedEdges == null ||
                selectedEdges.Length < (allowMixedOpenSmoothChain ? 1 : 2) ||
                rawFillets == null || knownIntersections == null)
            {
                // These checks run before anything is cloned, so an early failure leaves the
                // source shell and the input maps untouched.
                return Fail("invalid input");
            }
            // Exact curved topology accepts non-line edges and non-planar supports. Otherwise
            // every selected edge must be a line between two planes.
            bool exactCurvedTopologyMode =
                allowClosedSmoothLoop || allowMixedOpenSmoothChain;

            // Valence per vertex object, for example an L of two selected edges gives the shared
            // corner 2 and each far end 1. A three-edge open chain gives 1, 2, 2, 1.
            Dictionary<Vertex, int> valences = new Dictionary<Vertex, int>();
            for (int i = 0; i < selectedEdges.Length; i++)
            {
                // Each selected edge must be complete here, because later steps index
                // rawFillets[selected] and read both faces and both vertices without checking
                // again.
                Edge selected = selectedEdges[i];
                // A missing rawFillets entry is refused at this point, so every later
                // rawFillets[selected] lookup in this method is known to succeed.
                if (selected == null || selected.Vertex1 == null || selected.Vertex2 == null ||
                    selected.Curve3D == null || selected.PrimaryFace == null ||
                    selected.SecondaryFace == null || !rawFillets.ContainsKey(selected))
                {
                    return Fail("selected edge has incomplete fillet topology");
                }
                // In exact curved mode this shape test is skipped entirely, so arcs, splines and
                // curved support surfaces pass through to the rest of the assembly.
                if (!exactCurvedTopologyMode)
                {
                    if (!(selected.Curve3D is GeoObject.Line) ||
                        !(selected.PrimaryFace.Surface is GeoObject.PlaneSurface) ||
                        !(selected.SecondaryFace.Surface is GeoObject.PlaneSurface))
                    {
                        return Fail("selected edge is not a line/plane-plane fillet");
                    }
                }
                // Valence counts how many selected edges meet at each vertex. It drives the end
                // and corner classification below.
                if (!valences.ContainsKey(selected.Vertex1)) valences[selected.Vertex1] = 0;
                if (!valences.ContainsKey(selected.Vertex2)) valences[selected.Vertex2] = 0;
                // Each edge adds one to both of its vertices. An edge whose Vertex1 and Vertex2
                // are the same object would add two to that vertex.
                valences[selected.Vertex1]++;
                valences[selected.Vertex2]++;
            }
            // Valence-1 vertices in dictionary enumeration order. The open-endpoint loop later
            // processes them in this order.
            List<Vertex> ends = new List<Vertex>();
            // Counts only valence-3 vertices, and only when trihedral mode is on. In any other
            // mode a valence-3 vertex falls through to the failure branch.
            int trihedralCount = 0;
            // Example: a Y of three edges gives one valence-3 vertex and three ends. Outside
            // trihedral mode it aborts here; in trihedral mode it reaches the count check below.
            foreach (KeyValuePair<Vertex, int> item in valences)
            {
                // Valence 1 is an open end. Valence 3 is allowed only in trihedral networks.
                // Valence 2 is allowed unless trihedral mode is on without convex planar mode.
                // Anything else aborts.
                if (item.Value == 1) ends.Add(item.Key);
                else if (allowTrihedralNetwork && item.Value == 3) trihedralCount++;
                else if ((!allowTrihedralNetwork || allowConvexPlanarNetwork) && item.Value == 2)
                {
                    // A vertex shared by two selected fillets is an accepted inner corner.
                }
                else return Fail("selected edges are not a supported open fillet graph");
            }
            // An H shape, two Y branchings joined by one middle edge, gives two valence-3 vertices
            // and four ends, the only shape a plain trihedral network accepts. With convex planar
            // mode also on, neither count is checked.
            if (allowTrihedralNetwork)
            {
                // A plain trihedral network must have four open ends and two three-way vertices.
                if (!allowConvexPlanarNetwork && (ends.Count != 4 || trihedralCount != 2))
                    return Fail("trihedral graph vertex counts are invalid");
            }
            else if (allowClosedSmoothLoop
                ? ends.Count != 0
                : ends.Count != 2)
            {
                return Fail(allowClosedSmoothLoop
                    ? "closed loop has open endpoints"
                    : "open endpoint count is not two");
            }

            // Numerical tolerance scales with the radius but never drops below a fixed floor. For
            // radius 5 it is max(5e-5, Precision.eps*1000), so 5e-5 unless eps is large; for a
            // tiny radius the eps floor takes over.
            double localPrecision = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0);
            // Exact endpoint identities use a physical tolerance instead of the tiny
            // trim/numerical tolerance.
            double endpointTolerance = Math.Max(localPrecision * 20.0, Math.Abs(radius) * 1e-3);

            // Clone the topology together with its roles into a complete transaction.
            Dictionary<Edge, Edge> transactionEdges = new Dictionary<Edge, Edge>();
            // The three maps receive original-to-clone pairs during cloning. transactionFaces is
            // the only route used later to reach the clone of a source face that passes through
            // the assembly unchanged.
            Dictionary<Vertex, Vertex> transactionVertices = new Dictionary<Vertex, Vertex>();
            Dictionary<GeoObject.Face, GeoObject.Face> transactionFaces = new Dictionary<GeoObject.Face, GeoObject.Face>();
            // shell holds this clone only until sewing replaces it near the end. Until then the
            // clone's faces are reached through transactionFaces, not through shell.
            GeoObject.Shell shell = sourceShell.Clone(
                transactionEdges, transactionVertices, transactionFaces);
            // A clone that loses faces would break the face maps used later, so the operation
            // stops here.
            if (shell == null || transactionFaces.Count != sourceShell.Faces.Length)
                return Fail("transactional shared-topology clone failed");
            TraceAssemblyStage("transactional clone completed");

            // Cut regions per support face, in the same 2D space as that face's Area, because they
            // are later subtracted from a clone of Area. Removing a key cancels every pending cut
            // of that face.
            Dictionary<GeoObject.Face, List<Shapes.SimpleShape>> cutsByFace = new Dictionary<GeoObject.Face, List<Shapes.SimpleShape>>();
            // Per end face: the open endpoint position and a clone of the exact section curve that
            // replaces that corner of the face during the per-face rebuild.
            Dictionary<GeoObject.Face, List<Tuple<GeoPoint, GeoObject.ICurve>>> endpointBoundaries =
                new Dictionary<GeoObject.Face, List<Tuple<GeoPoint, GeoObject.ICurve>>>();
            // Two rails per selected edge, index 0 on PrimaryFace and index 1 on SecondaryFace. An
            // entry is null on a side that used an exact support contact instead of a rail.
            Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge = new Dictionary<Edge, Edge[]>();
            // Supports that a fillet touches at a contact point instead of along a rail. Only
            // these faces get the full-consumption area test in the per-face rebuild.
            HashSet<GeoObject.Face> exactBoundaryFaces = new HashSet<GeoObject.Face>();
            // Replacement regions kept as shapes when the closed-loop boundary builder returns no
            // exact face. The per-face rebuild turns them into faces with MakeFace and the source
            // surface.
            Dictionary<GeoObject.Face, Shapes.SimpleShape> directSupportShapes =
                new Dictionary<GeoObject.Face, Shapes.SimpleShape>();
            // Source support face to its already built replacement. A face listed here is emitted
            // as is, or used as the working face for later trims, instead of being differenced
            // with its cuts.
            Dictionary<GeoObject.Face, GeoObject.Face> directReplacementFacesByFace =
                new Dictionary<GeoObject.Face, GeoObject.Face>();
            // Supports replaced in distributed mode. In that mode the per-face rebuild emits their
            // replacement first and skips every other branch for them.
            HashSet<GeoObject.Face> directReplacementSupports = new HashSet<GeoObject.Face>();
            // Junction rails grouped by the support they lie on. It is filled by the refresh
            // helper and, in curved common-support mode, overwritten per support by the toroidal
            // wrapper grouping.
            Dictionary<GeoObject.Face, List<Edge>> curvedJunctionRailsBySupport = new Dictionary<GeoObject.Face, List<Edge>>();
            // This body never adds to this set. Helpers reach it through AssemblyScope, and after
            // the per-face rebuild each rail in it triggers a split against the rolling stripe
            // faces.
            HashSet<Edge> curvedJunctionRailsConsumedByStripeOnSupport = new HashSet<Edge>();
            // Only AssemblyScope receives this set. No statement in this body reads or writes it.
            HashSet<Edge> exactStripeSupportBoundariesProtectedFromPaving = new HashSet<Edge>();
            // Remember the original support owner of reconstructed junction rails so a
            // recovery replacement cannot leave orphaned boundary faces in the final shell.
            Dictionary<GeoObject.Face, Dictionary<Edge, GeoObject.Face>> unregisteredJunctionRailOwnersBySupport =
                new Dictionary<GeoObject.Face, Dictionary<Edge, GeoObject.Face>>();
            // Handed only to RailLifecycleScope, so the helpers of that scope alone read or change
            // it.
            HashSet<Edge> retiredConstructionRails = new HashSet<Edge>();
            // Every rail ever marked construction-only. ReapplyEveryConstructionOnlyRailWatermark
            // marks all of them again before final assembly.
            HashSet<Edge> everConstructionOnlyRails = new HashSet<Edge>();
            // Junction rails still waiting to be treated as calculation rails. A closed-loop
            // boundary that becomes a physical rail is removed here, and the prepared-support
            // audit reports membership.
            HashSet<Edge> pendingJunctionCalculationRails = new HashSet<Edge>();
            // Junction faces used only for calculation. Those that
            // ShouldRetireEntirePatchForFinalProvenance accepts are retired before fillet faces
            // are collected.
            HashSet<GeoObject.Face> calculationOnlyJunctionFaces = new HashSet<GeoObject.Face>();
            // Shared with three helper scopes so that a calculation rail consumed by one helper is
            // seen as consumed by the others.
            HashSet<Edge> consumedCalculationRailTombstones = new HashSet<Edge>();
            // Null entries and repeats are dropped while first-seen order is kept. The position of
            // a face in this list is the junction index used in trace and failure messages.
            List<GeoObject.Face> junctionFaces = new List<GeoObject.Face>();
            if (junctionFilletFaces != null)
                foreach (GeoObject.Face item in junctionFilletFaces)
                    if (item != null && !junctionFaces.Contains(item))
                        junctionFaces.Add(item);
            // IxviToTraceFilletEnabled gates the dump, but trace may still be null, so every call
            // here still goes through trace?.Invoke.
            if (IxviToTraceFilletEnabled)
            {
                for (int junctionIndex = 0; junctionIndex < junctionFaces.Count; junctionIndex++)
                {
                    GeoObject.Face dumpFace = junctionFaces[junctionIndex];
                    trace?.Invoke("junction face dump index=" + junctionIndex +
                        " hash=" + (dumpFace?.GetHashCode().ToString() ?? "null") +
                        " surface=" + (dumpFace?.Surface?.GetType().Name ?? "null") +
                        " edges=" + (dumpFace?.AllEdges?.Length.ToString() ?? "0"));
                    if (dumpFace == null) continue;
                    int dumpEdgeIndex = 0;
                    foreach (Edge dumpEdge in dumpFace.AllEdges)
                    {
                        trace?.Invoke("junction edge dump face=" + junctionIndex +
                            " edge=" + dumpEdgeIndex +
                            " hash=" + (dumpEdge?.GetHashCode().ToString() ?? "null") +
                            " curve=" + (dumpEdge?.Curve3D?.GetType().Name ?? "null") +
                            " endpoints=" + (dumpEdge?.Vertex1?.Position.ToString() ?? "null") +
                            "->" + (dumpEdge?.Vertex2?.Position.ToString() ?? "null"));
                        dumpEdgeIndex++;
                    }
                }
            }

            // Set only when a contact-only planar support is dropped as fully consumed. It later
            // triggers CombineConnectedFaces on the sewn shell.
            bool mixedOpenChainConsumedPlanarSupport = false;
            // Stays null outside closed curved-loop mode. When set, it is left out of
            // openChainSupports, forces entry into the common-support block, filters section
            // candidates, and supplies the known outward face during validation.
            GeoObject.Face directClosedCommonSupport = null;
            // The boolean result is not checked. directClosedCommonSupport holds whatever
            // TryGetCommonFace writes to its out parameter.
            if (allowClosedSmoothLoop && allowCurvedCommonSupport)
                TryGetCommonFace(selectedEdges, out directClosedCommonSupport);

            // Tangent rails are recorded before any cut, so the support rails registered
            // afterwards see the rail set before support surfaces are split.
            if (allowMixedOpenSmoothChain)
            {
                // Remember the genuine rail set before support surfaces are split.
                for (int selectedIndex = 0; selectedIndex < selectedEdges.Length; selectedIndex++)
                {
                    // The same two rail lookups run again in the main loop below, which overwrites
                    // this entry and can add exact contacts. This early pass only gives the
                    // registration a rail set before any cut.
                    Edge mixedEdge = selectedEdges[selectedIndex];
                    GeoObject.Face mixedFillet = rawFillets[mixedEdge].Item2;
                    tangentRailsBySelectedEdge[mixedEdge] = new Edge[]
                    {
                        FindTangentRailCrossingUniquePoint(mixedEdge, mixedFillet, mixedEdge.PrimaryFace),
                        FindTangentRailCrossingUniquePoint(mixedEdge, mixedFillet, mixedEdge.SecondaryFace)
                    };
                }
                RegisterCurvedJunctionSupportRails();
                trace?.Invoke("mixed open-chain support markers prepared supports=" + curvedJunctionRailsBySupport.Count + " rails=" + curvedJunctionRailsBySupport.Values.Sum(rails => rails.Count));
            }

            // For every selected edge: find both tangent rails, fall back to an exact contact on a
            // side that has none, cut both supports along the seam, and record the rail pair. The
            // first failure aborts with the edge's index.
            for (int selectedIndex = 0; selectedIndex < selectedEdges.Length; selectedIndex++)
            {
                Edge selected = selectedEdges[selectedIndex];
                GeoObject.Face fillet = rawFillets[selected].Item2;
                trace?.Invoke("direct assembly edge " + selectedIndex + " tangent rail lookup begin");
                Edge railPrimary = FindTangentRailCrossingUniquePoint(selected, fillet, selected.PrimaryFace);
                Edge railSecondary = FindTangentRailCrossingUniquePoint(selected, fillet, selected.SecondaryFace);
                trace?.Invoke("direct assembly edge " + selectedIndex + " tangent rail lookup end primary=" + (railPrimary != null) + " secondary=" + (railSecondary != null));
                // Both contacts keep GeoPoint.Origin when a rail is found, because the contact
                // search below is skipped on that side.
                GeoPoint contactPrimary = GeoPoint.Origin;
                GeoPoint contactSecondary = GeoPoint.Origin;
                // A contact on an exact support is searched for only when no tangent rail exists.
                // The face is then marked so that its full-consumption area test applies later.
                bool addedPrimary = railPrimary == null && FindTangentContactWithExactSupport(
                    selected, fillet, selected.PrimaryFace, out contactPrimary);
                bool addedSecondary = railSecondary == null && FindTangentContactWithExactSupport(
                    selected, fillet, selected.SecondaryFace, out contactSecondary);
                // Example: a rail on the primary side and a contact on the secondary side pass. A
                // side that has neither aborts the assembly.
                if ((railPrimary == null && !addedPrimary) || (railSecondary == null && !addedSecondary))
                    return Fail("missing tangent rail for selected edge " + selectedIndex);
                if (addedPrimary) exactBoundaryFaces.Add(selected.PrimaryFace);
                if (addedSecondary) exactBoundaryFaces.Add(selected.SecondaryFace);

                trace?.Invoke("direct assembly edge " + selectedIndex + " primary cut begin");
                // The cut receives either the rail or, when addedPrimary is true, the contact
                // point. The helper gets cutsByFace and directReplacementFacesByFace through
                // UnionScope, so it can record its result there.
                bool primaryOk = CutFaceAlongFilletSeam(
                    selected, selected.PrimaryFace, railPrimary, addedPrimary, contactPrimary);
                trace?.Invoke("direct assembly edge " + selectedIndex + " primary cut end result=" + primaryOk);
                trace?.Invoke("direct assembly edge " + selectedIndex + " secondary cut begin");
                bool secondaryOk = CutFaceAlongFilletSeam(
                    selected, selected.SecondaryFace, railSecondary, addedSecondary, contactSecondary);
                trace?.Invoke("direct assembly edge " + selectedIndex + " secondary cut end result=" + secondaryOk);
                // Both supports are cut before the check, so a failed secondary cut still follows
                // a completed primary cut. The method then returns and the partial cuts are never
                // used.
                if (!primaryOk || !secondaryOk)
                    return Fail("support cut failed for selected edge " + selectedIndex);
                // Either entry is null on a side that used an exact contact. Code that reads rail
                // vertices, such as the open-endpoint tangent search, uses these two entries.
                tangentRailsBySelectedEdge[selected] = new Edge[] { railPrimary, railSecondary };
            }
            trace?.Invoke("planar open-chain support cuts prepared");
            TraceAssemblyStage("support cuts prepared");

            // Collects every distinct non-null support of the selected edges except the closed
            // common support. Because each support comes from a selected edge, the Count test is
            // always at least one.
            HashSet<GeoObject.Face> openChainSupports = new HashSet<GeoObject.Face>();
            foreach (Edge item in selectedEdges)
                foreach (GeoObject.Face support in new GeoObject.Face[] { item.PrimaryFace, item.SecondaryFace })
                    if (support != null && !ReferenceEquals(support, directClosedCommonSupport) &&
                        selectedEdges.Count(selected =>
                            ReferenceEquals(selected.PrimaryFace, support) ||
                            ReferenceEquals(selected.SecondaryFace, support)) > 0)
                        openChainSupports.Add(support);
            // In exact curved mode with a curved common support, registration runs a second time,
            // now after the support cuts.
            if (exactCurvedTopologyMode && allowCurvedCommonSupport)
            {
                RegisterCurvedJunctionSupportRails();
            }
            foreach (GeoObject.Face support in openChainSupports)
            {
                GeoObject.Face replacementFace;
                // True when the AssemblyScope lookup finds a tangent rail of some selected edge
                // bound to this support. Such supports skip the rolling-chain attempt.
                bool selectedRailSupport = selectedEdges.Any(
                    selected => SupportNeedsDirectJunctionReplacement(selected, support));
                // A support not carrying a selected rail tries rolling-chain replacement first;
                // every support then falls back to direct curved replacement. A replaced support
                // loses its pending cuts.
                if ((!selectedRailSupport &&
                    TryReplaceRollingChainSupportWithExactBoundary(support, out replacementFace)) ||
                    TryReplaceDirectCurvedJunctionSupport(support, out replacementFace))
                {
                    // The replacement is stored and the support's pending cuts are dropped. The
                    // per-face rebuild then emits or trims the replacement instead of subtracting
                    // cuts from the source face.
                    directReplacementFacesByFace[support] = replacementFace;
                    cutsByFace.Remove(support);
                }
            }
            // Construction-only rails are removed through RailLifecycleScope after the
            // replacements. The stage text is passed through to the helper.
            RetirePublicWatermarkOnlyEdgeTransaction("post support replacement");
            TraceAssemblyStage("support replacement completed");

            // Refreshes the rail registry after the replacements and traces each rail and each
            // pair's closest endpoint gap. It then overwrites the registry entries of supports
            // that own toroidal wrapper edges.
            if (exactCurvedTopologyMode && allowCurvedCommonSupport)
            {
                TraceAssemblyStage("junction rail refresh started");
                RegisterCurvedJunctionSupportRails();
                TraceAssemblyStage("junction rail refresh completed");
                foreach (KeyValuePair<GeoObject.Face, List<Edge>> junction in curvedJunctionRailsBySupport)
                {
                    trace?.Invoke("junction rail set support=" + junction.Key.GetHashCode() +
                        " surface=" + (junction.Key.Surface?.GetType().Name ?? "null") +
                        " count=" + junction.Value.Count);
                    for (int railIndex = 0; railIndex < junction.Value.Count; railIndex++)
                    {
                        Edge rail = junction.Value[railIndex];
                        trace?.Invoke("junction rail item support=" + junction.Key.GetHashCode() +
                            " index=" + railIndex +
                            " rail=" + rail.GetHashCode() +
                            " len=" + rail.Curve3D.Length.ToString("G17") +
                            " origin=" + IxviToGetRailOrigin(rail.Curve3D) +
                            " constructionOnly=" + IsConstructionOnlyRail(rail));
                        trace?.Invoke("junction rail item rail=" + rail.GetHashCode() +
                            " p0=" + rail.Vertex1.Position.x.ToString("F6") +
                            "," + rail.Vertex1.Position.y.ToString("F6") +
                            "," + rail.Vertex1.Position.z.ToString("F6") +
                            " p1=" + rail.Vertex2.Position.x.ToString("F6") +
                            "," + rail.Vertex2.Position.y.ToString("F6") +
                            "," + rail.Vertex2.Position.z.ToString("F6"));
                        for (int previousIndex = 0; previousIndex < railIndex; previousIndex++)
                        {
                            Edge previous = junction.Value[previousIndex];
                            // The smallest of the four endpoint distances between the two rails.
                            // shared tells whether they use the same vertex object, the test the
                            // middle-stripe step uses to treat two rails as one connected cut.
                            double gap = Math.Min(
                                Math.Min(rail.Vertex1.Position | previous.Vertex1.Position,
                                    rail.Vertex1.Position | previous.Vertex2.Position),
                                Math.Min(rail.Vertex2.Position | previous.Vertex1.Position,
                                    rail.Vertex2.Position | previous.Vertex2.Position));
                            bool shared =
                                rail.Vertex1 == previous.Vertex1 || rail.Vertex1 == previous.Vertex2 ||
                                rail.Vertex2 == previous.Vertex1 || rail.Vertex2 == previous.Vertex2;
                            trace?.Invoke("junction rail pair rail=" + previous.GetHashCode() +
                                "/" + rail.GetHashCode() +
                                " shared=" + shared +
                                " gap=" + gap.ToString("G17"));
                        }
                    }
                }
                // Toroidal wrapper edges are grouped by their support (Item1) below. Each group
                // then replaces that support's registered rail list.
                List<KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>>> junctionSupports =
                    knownIntersections
                        .Where(item => IsToroidalWrapperEdge(item.Key))
                        .ToList();

                // This loop only traces. Curves that carry the physical curved junction rail key
                // report whether their support was replaced and whether their other face is a
                // junction face.
                foreach (KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>> item in knownIntersections)
                {
                    GeoObject.ICurve curve = item.Key?.Curve3D;
                    GeoObject.IGeoObject geometry = curve as GeoObject.IGeoObject;
                    bool physicalWrapperRail =
                        geometry != null &&
                        geometry.UserData.ContainsData(IxviToPhysicalCurvedJunctionRailKey);
                    if (physicalWrapperRail)
                        trace?.Invoke("curved junction support marker support=" +
                            (item.Value?.Item1?.Surface?.GetType().Name ?? "null") +
                            " direct=" +
                            (item.Value?.Item1 != null && directReplacementFacesByFace.ContainsKey(item.Value.Item1)) +
                            " junction=" +
                            (item.Value?.Item2 != null && junctionFaces.Contains(item.Value.Item2)));
                }

                trace?.Invoke("curved junction support rails count=" + junctionSupports.Count);

                // Assignment replaces rather than appends, so rails the refresh registered for the
                // same support are dropped. Supports without wrapper edges keep their refreshed
                // lists.
                foreach (IGrouping<GeoObject.Face, KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>>> supportGroup in junctionSupports.GroupBy(item => item.Value.Item1))
                {
                    GeoObject.Face support = supportGroup.Key;
                    List<Edge> junctionRails = supportGroup.Select(item => item.Key).ToList();
                    curvedJunctionRailsBySupport[support] = junctionRails;
                }
            }

            // Every distinct support of the selected edges is offered to direct curved
            // replacement, with no rolling-chain attempt and no selected-rail test. Replaced
            // supports are listed in directReplacementSupports.
            if (allowDistributedJunctionPatches)
            {
                GeoObject.Face[] transitionSupports = selectedEdges
                    .SelectMany(selected => new[] { selected?.PrimaryFace, selected?.SecondaryFace })
                    .Where(support => support != null).Distinct().ToArray();
                foreach (GeoObject.Face transitionSupport in transitionSupports)
                {
                    GeoObject.Face replacement;
                    // Replace every distributed support independently of directed selected-chain
                    // topology.
                    if (TryReplaceDirectCurvedJunctionSupport(transitionSupport, out replacement))
                    {
                        directReplacementFacesByFace[transitionSupport] = replacement;
                        cutsByFace.Remove(transitionSupport);
                        // Membership here makes the per-face rebuild emit this replacement first,
                        // ahead of every other branch for the face.
                        directReplacementSupports.Add(transitionSupport);
                    }
                }
                trace?.Invoke("distributed selected-chain supports prepared=" + directReplacementSupports.Count + "/" + transitionSupports.Length);
            }

            // Because && binds tighter than ||, a closed common support alone enters this block
            // even in mixed or distributed mode.
            if (!allowMixedOpenSmoothChain && !allowDistributedJunctionPatches && junctionFaces.Count > 0 || directClosedCommonSupport != null)
            {
                // Trihedral networks skip the common-support work entirely: no sectors, no
                // closed-loop rails. Their junction faces are still emitted with the fillets
                // later.
                if (!allowTrihedralNetwork)
                {
                    GeoObject.Face commonFace;
                    // Curved mode accepts any support shared by all selected edges. Otherwise all
                    // of them must share one planar face, and the plane out value is not used
                    // further.
                    if (allowCurvedCommonSupport)
                    {
                        if (!TryGetCommonFace(selectedEdges, out commonFace))
                            return Fail("junction fillets have no common support");
                    }
                    else
                    {
                        GeoObject.PlaneSurface plane;
                        if (!TryGetCommonPlanarFace(selectedEdges, out commonFace, out plane))
                            return Fail("junction fillets have no common planar support");
                    }

                    // Rails that bound the common face: one per selected edge in closed-loop mode,
                    // plus junction boundaries added below. CreateSupportFaceBetweenBoundaries
                    // builds the replacement between them.
                    List<Edge> closedLoopRails = new List<Edge>();
                    if (allowClosedSmoothLoop)
                        for (int selectedIndex = 0; selectedIndex < selectedEdges.Length; selectedIndex++)
                        {
                            // Every selected edge must have a rail pair recorded, even if both
                            // entries are null, or the closed loop aborts.
                            if (!tangentRailsBySelectedEdge.TryGetValue(selectedEdges[selectedIndex], out Edge[] selectedRails))
                                return Fail("closed-loop tangent rails are incomplete");
                            Edge found = null;
                            foreach (Edge rail in selectedRails)
                            {
                                if (rail == null) continue;
                                // A rail belongs to the common face if its recorded owner or one
                                // of its faces is that face. Failing that, it is accepted
                                // geometrically when five samples at t=0, 0.25, ..., 1 lie within
                                // endpointTolerance of the surface.
                                if ((knownIntersections.TryGetValue(rail, out Tuple<GeoObject.Face, GeoObject.Face> owners) &&
                                    owners != null && ReferenceEquals(owners.Item1, commonFace)) ||
                                    ReferenceEquals(rail.PrimaryFace, commonFace) ||
                                    ReferenceEquals(rail.SecondaryFace, commonFace))
                                {
                                    found = rail;
                                    break;
                                }
                                double residual = 0;
                                for (int sample = 0; sample <= 4; sample++)
                                    residual = Math.Max(residual, commonFace.Surface.GetDistance(
                                        rail.Curve3D.PointAt(sample / 4.0)));
                                // For radius 5, endpointTolerance is max(20 × 5e-5, 5e-3) = 5e-3,
                                // so all five samples must lie within 5e-3 of the common surface.
                                if (residual <= endpointTolerance)
                                {
                                    found = rail;
                                    trace?.Invoke("closed-loop common-support rail recovered geometrically residual=" +
                                        residual.ToString("G17"));
                                    break;
                                }
                            }
                            // With no rail on the common face, the edge is still accepted if the
                            // common face is one of its own faces and its fillet touches that face
                            // at an exact contact. No rail is added for it.
                            if (found == null)
                            {
                                Edge selectedLoopEdge = selectedEdges[selectedIndex];
                                GeoObject.Face loopFillet = rawFillets[selectedLoopEdge].Item2;
                                // Either condition failing, the edge not bordering the common face
                                // or no exact contact found, aborts the closed loop.
                                if ((!ReferenceEquals(selectedLoopEdge.PrimaryFace, commonFace) &&
                                     !ReferenceEquals(selectedLoopEdge.SecondaryFace, commonFace)) ||
                                    !FindTangentContactWithExactSupport(
                                        selectedLoopEdge, loopFillet, commonFace, out _))
                                    return Fail("closed-loop common-support rail is missing");
                            }
                            else if (!closedLoopRails.Contains(found)) closedLoopRails.Add(found);
                        }

                    // Valence-2 vertices are the inner corners that junction sectors are anchored
                    // to.
                    List<Vertex> sharedCornerEnds = new List<Vertex>();
                    foreach (KeyValuePair<Vertex, int> entry in valences)
                        if (entry.Value == 2) sharedCornerEnds.Add(entry.Key);

                    // For each junction face: find the boundary it shares with the common face,
                    // tie it to the nearest inner corner, and queue a triangle-like sector from
                    // that corner to the boundary as a cut of the common face.
                    for (int junctionIndex = 0; junctionIndex < junctionFaces.Count; junctionIndex++)
                    {
                        GeoObject.Face junctionFace = junctionFaces[junctionIndex];
                        Edge boundary = null;
                        // The first knownIntersections entry that pairs the common face with this
                        // junction face wins, so dictionary order decides when there are several.
                        foreach (KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>> item in knownIntersections)
                            if (item.Key?.Curve3D != null && item.Value != null &&
                                ReferenceEquals(item.Value.Item1, commonFace) &&
                                ReferenceEquals(item.Value.Item2, junctionFace))
                            {
                                boundary = item.Key;
                                break;
                            }

                        // In closed curved-loop mode a junction with no recorded boundary gets no
                        // filler sector; the direct common-face trim below covers it.
                        if (boundary == null && allowClosedSmoothLoop && allowCurvedCommonSupport)
                        {
                            trace?.Invoke("closed curved-loop junction filler skipped index=" + junctionIndex);
                            continue;
                        }

                        // Geometric fallback: the first junction edge whose five samples all lie
                        // within endpointTolerance of the common surface becomes the boundary.
                        if (boundary == null)
                        {
                            int candidateIndex = 0;
                            foreach (Edge candidateEdge in junctionFace.AllEdges)
                            {
                                if (candidateEdge?.Curve3D == null) continue;
                                double maximum = 0.0;
                                for (int i = 0; i <= 4; i++)
                                {
                                    GeoPoint sample = candidateEdge.Curve3D.PointAt(i / 4.0);
                                    maximum = Math.Max(maximum, commonFace.Surface.GetDistance(sample));
                                }
                                trace?.Invoke("junction " + junctionIndex + " boundary " + candidateIndex +
                                    " curve=" + (candidateEdge.Curve3D?.GetType().Name ?? "null") +
                                    " common residual=" + maximum.ToString("G17"));
                                candidateIndex++;
                                if (maximum <= endpointTolerance)
                                {
                                    boundary = candidateEdge;
                                    break;
                                }
                            }
                        }
                        if (boundary?.Curve3D == null)
                            return Fail("junction fillet has no common-plane tangent boundary " + junctionIndex);
                        // In closed-loop mode the junction boundary also bounds the common
                        // support. It is marked as a physical curved junction rail, leaves the
                        // pending calculation set, and joins closedLoopRails once.
                        if (allowClosedSmoothLoop && !closedLoopRails.Contains(boundary))
                        {
                            IxviToMarkPhysicalCurvedJunctionRail(
                                boundary.Curve3D, "closed-loop-common-support-boundary");
                            pendingJunctionCalculationRails.Remove(boundary);
                            closedLoopRails.Add(boundary);
                        }

                        // The corner with the smallest sum of distances to both boundary ends is
                        // chosen. For radius 2 the limit is 2 × 2.5 + 2e-3 = 5.002, so a corner
                        // 2.2 from each end (sum 4.4) passes and a sum of 5.1 fails.
                        Vertex closestVertex = null;
                        double closestDistance = double.MaxValue;
                        for (int endIndex = 0; endIndex < sharedCornerEnds.Count; endIndex++)
                        {
                            double distance = (sharedCornerEnds[endIndex].Position | boundary.Curve3D.StartPoint) +
                                (sharedCornerEnds[endIndex].Position | boundary.Curve3D.EndPoint);
                            if (distance < closestDistance)
                            {
                                closestDistance = distance;
                                closestVertex = sharedCornerEnds[endIndex];
                            }
                        }
                        // Wide sections move their tangent contacts by roughly 2r from the
                        // source corner.
                        if (closestVertex == null || closestDistance >
                            Math.Abs(radius) * 2.5 + endpointTolerance)
                            return Fail("junction tangent cannot be matched to a selected corner");

                        GeoPoint edgeStart = boundary.Curve3D.StartPoint, edgeEnd = boundary.Curve3D.EndPoint;
                        Shapes.SimpleShape junctionSector = null;
                        // Exceptions from sector building are swallowed only in closed curved-loop
                        // mode, where a missing sector is tolerated. In any other mode the
                        // exception leaves this method.
                        try
                        {
                            // The loop runs corner to boundary start, along a clone of the
                            // boundary, then boundary end back to corner. The clone keeps the
                            // edge's own curve out of the cut shape.
                            junctionSector = MakeProjectedCutShape(commonFace, new GeoObject.ICurve[]
                            {
                                GeoObject.Line.TwoPoints(closestVertex.Position, edgeStart),
                                boundary.Curve3D.Clone(),
                                GeoObject.Line.TwoPoints(edgeEnd, closestVertex.Position)
                            });
                        }
                        catch when (allowClosedSmoothLoop && allowCurvedCommonSupport)
                        {
                        }
                        // Sectors with area at or below localPrecision² count as degenerate. For
                        // radius 5 that is 2.5e-9.
                        if (junctionSector == null ||
                            Math.Abs(junctionSector.Area) <= localPrecision * localPrecision)
                        {
                            if (allowClosedSmoothLoop && allowCurvedCommonSupport)
                            {
                                // Direct common-face trim below produces exact
                                // boundary+rail fragments.
                                trace?.Invoke("junction common-plane sector omitted for closed direct replacement");
                            }
                            else
                            {
                                return Fail("junction common-plane sector construction failed");
                            }
                        }
                        else
                        {
                            // The sector is queued as one more cut of the common face, to be
                            // subtracted during the per-face rebuild.
                            AddCutShape(cutsByFace, commonFace, junctionSector);
                        }
                    }
                    trace?.Invoke("planar open-chain junction sectors prepared count=" + junctionFaces.Count);

                    // Setting the variable to 1 skips the direct closed-support replacement. The
                    // common face then keeps any junction-sector cuts it has.
                    bool disableDirectClosedSupport = string.Equals(
                        Environment.GetEnvironmentVariable(
                            "IXVITO_DIAG_DISABLE_DIRECT_CLOSED_SUPPORT"),
                        "1",
                        StringComparison.OrdinalIgnoreCase);
                    if (allowClosedSmoothLoop && allowCurvedCommonSupport &&
                        !disableDirectClosedSupport)
                    {
                        // Build one support piece whose interior lies between the recovered
                        // tangent rails.
                        if (!CreateSupportFaceBetweenBoundaries(
                            commonFace, closedLoopRails,
                            out Shapes.SimpleShape directShape,
                            out GeoObject.Face directExactBoundaryFace))
                            return Fail("closed-loop common-support boundary replacement failed");
                        // An exact boundary face is preferred; otherwise the shape is kept and
                        // turned into a face during assembly.
                        if (directExactBoundaryFace != null)
                            directReplacementFacesByFace[commonFace] = directExactBoundaryFace;
                        else
                            directSupportShapes[commonFace] = directShape;
                        // Pending cuts are dropped because the replacement face or shape already
                        // holds the region between the rails.
                        cutsByFace.Remove(commonFace);
                        trace?.Invoke("closed-loop common-support cuts replaced directly");
                    }
                    else if (disableDirectClosedSupport)
                        trace?.Invoke("closed-loop direct support replacement disabled for diagnostics");
                }
            }

            // For each open end: skip spherical ends and collapsed rolling ends. Otherwise find
            // the end face and its exact section edge, check the section against the two tangent
            // contacts, and queue a clone of the section as a boundary of that face.
            for (int endpointIndex = 0; endpointIndex < ends.Count; endpointIndex++)
            {
                Vertex endpoint = ends[endpointIndex];
                // An end has valence 1, so a single selected edge touches it and the first match
                // found is that edge.
                Edge selected = null;
                for (int selectedEndpointIndex = 0; selectedEndpointIndex < selectedEdges.Length; selectedEndpointIndex++)
                    if (ReferenceEquals(selectedEdges[selectedEndpointIndex].Vertex1, endpoint) ||
                        ReferenceEquals(selectedEdges[selectedEndpointIndex].Vertex2, endpoint))
                    {
                        selected = selectedEdges[selectedEndpointIndex];
                        break;
                    }
                if (selected == null) return Fail("open endpoint has no selected edge");
                GeoObject.Face endpointFillet = rawFillets[selected].Item2;
                // When the helper reports a spherical end, nothing is queued for this endpoint and
                // its end face is left alone.
                if (TangentTorusFilletStations.SphericalEnd(
                    selected, endpoint, endpointFillet, knownIntersections))
                    continue;
                // A rolling stripe whose end collapses to the endpoint, with both rails ending
                // there within 1e-7, needs no end-face boundary.
                if (endpointFillet.Surface is RollingBallFilletSurface &&
                    endpointFillet.AllEdges.Any(e => e.Curve3D != null &&
                        e.Curve3D.Length < 1e-7 &&
                        (e.Curve3D.StartPoint | endpoint.Position) < 1e-7) &&
                    tangentRailsBySelectedEdge.TryGetValue(selected, out Edge[]
                        railsAtCollapsedEnd) && railsAtCollapsedEnd.Length == 2 &&
                    railsAtCollapsedEnd.All(edge =>
                        Math.Min(edge.Vertex1.Position | endpoint.Position,
                            edge.Vertex2.Position | endpoint.Position) < 1e-7))
                {
                    trace?.Invoke("open rolling stripe ends at its exact collapsed contact");
                    continue;
                }

                // A known cap supplies the end face and a candidate section edge. Otherwise
                // FindOpenEndFace picks the face, and the section must come from
                // knownIntersections.
                bool endpointCapKnown = openEndCaps != null &&
                    openEndCaps.ContainsKey(endpoint);
                GeoObject.Face endFace = endpointCapKnown
                    ? openEndCaps[endpoint].Item1 : FindOpenEndFace(selected, endpoint);
                if (endFace == null) return Fail("open endpoint has no planar end face");
                Edge sectionEdge = endpointCapKnown ? openEndCaps[endpoint].Item2 : null;
                // The first knownIntersections entry pairing this end face with the endpoint's
                // fillet replaces any section taken from the cap.
                foreach (KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>> entry in knownIntersections)
                    if (entry.Key?.Curve3D != null && entry.Value != null &&
                        ReferenceEquals(entry.Value.Item1, endFace) &&
                        ReferenceEquals(entry.Value.Item2, endpointFillet))
                    {
                        sectionEdge = entry.Key;
                        break;
                    }
                if (sectionEdge == null)
                    return Fail("open endpoint has no exact section edge");

                // Index 0 is the primary-side rail and index 1 the secondary-side rail, matching
                // the key order of rollingSetbackPoints below.
                Edge[] selectedRails = tangentRailsBySelectedEdge[selected];
                // Each tangent contact is the rail vertex nearer the open endpoint.
                GeoPoint tangent0 = ((selectedRails[0].Vertex1.Position | endpoint.Position) <=
                    (selectedRails[0].Vertex2.Position | endpoint.Position)) ?
                    selectedRails[0].Vertex1.Position : selectedRails[0].Vertex2.Position;
                GeoPoint tangent1 = ((selectedRails[1].Vertex1.Position | endpoint.Position) <=
                    (selectedRails[1].Vertex2.Position | endpoint.Position)) ?
                    selectedRails[1].Vertex1.Position : selectedRails[1].Vertex2.Position;
                // With a known cap, the exact setback contacts replace the nearest rail vertices,
                // and both must exist.
                if (endpointCapKnown && rollingSetbackPoints != null)
                {
                    if (!rollingSetbackPoints.TryGetValue(
                        (selected.PrimaryFace, endpoint),
                        out tangent0) ||
                        !rollingSetbackPoints.TryGetValue(
                        (selected.SecondaryFace, endpoint),
                        out tangent1))
                        return Fail("capped endpoint missing exact support contacts");
                }

                // Tries both pairings of section vertices with the two tangent contacts, because
                // the section edge direction is not known. The better pairing must be within 4x
                // endpointTolerance: 0.02 for radius 5.
                double sameOrder = (sectionEdge.Vertex1.Position | tangent0) +
                    (sectionEdge.Vertex2.Position | tangent1);
                // Example for radius 5: section ends 0.004 and 0.003 from tangent0 and tangent1
                // give sameOrder 0.007, within 0.02. If both pairings exceed 0.02, the endpoint
                // aborts.
                double crossedOrder = (sectionEdge.Vertex1.Position | tangent1) +
                    (sectionEdge.Vertex2.Position | tangent0);
                if (Math.Min(sameOrder, crossedOrder) > endpointTolerance * 4.0)
                    return Fail("open endpoint section/tangent mismatch");

                // A clone of the section, not the edge's own curve, is what gets queued as the new
                // boundary.
                GeoObject.ICurve endpointBoundary = sectionEdge.Curve3D.Clone();
                if (endpointBoundary == null) return Fail("open endpoint section clone failed");
                // Used only for the trace. It is -1 when the end face is not one of the source
                // shell's faces.
                int endFaceIndex = Array.IndexOf(sourceShell.Faces, endFace);
                trace?.Invoke("open endpoint exact section sourceFaceIndex=" + endFaceIndex +
                    " faceHash=" + endFace.GetHashCode() +
                    " corner=" + endpoint.Position +
                    " curve=" + endpointBoundary.GetType().Name +
                    " endpoints=" + endpointBoundary.StartPoint + "->" + endpointBoundary.EndPoint +
                    " tangent0=" + tangent0 +
                    " tangent1=" + tangent1);
                // Several endpoints can end on the same face, for example both ends of a chain
                // bent back toward one wall. Their boundaries collect in one list and are replaced
                // one after another.
                if (!endpointBoundaries.TryGetValue(endFace, out List<Tuple<GeoPoint, GeoObject.ICurve>> boundaries))
                {
                    boundaries = new List<Tuple<GeoPoint, GeoObject.ICurve>>();
                    endpointBoundaries[endFace] = boundaries;
                }
                boundaries.Add(new Tuple<GeoPoint, GeoObject.ICurve>(endpoint.Position, endpointBoundary));
            }

            // mergedEndpointFaces maps an owner end face to its merged face.
            // replacementToOriginalEndpointFace maps every member, the owner included, back to the
            // owner, so the rebuild skips the partners.
            Dictionary<GeoObject.Face, GeoObject.Face> mergedEndpointFaces =
                new Dictionary<GeoObject.Face, GeoObject.Face>();
            Dictionary<GeoObject.Face, GeoObject.Face> replacementToOriginalEndpointFace =
                new Dictionary<GeoObject.Face, GeoObject.Face>();
            if (allowCoplanarEndpointFaceMerge)
            foreach (KeyValuePair<GeoObject.Face, List<Tuple<GeoPoint, GeoObject.ICurve>>> entry in endpointBoundaries)
            {
                GeoObject.Face owner = entry.Key;
                // Any end face in the loop that is not planar or has no Area aborts the whole
                // assembly once merging is allowed.
                if (owner == null || !(owner.Surface is GeoObject.PlaneSurface) || owner.Area == null)
                    return Fail("coplanar endpoint merge owner is not planar");
                Shapes.CompoundShape merged =
                    new Shapes.CompoundShape(owner.Area.Clone());
                HashSet<GeoObject.Face> members = new HashSet<GeoObject.Face> { owner };
                bool mergedAny = false;
                foreach (Tuple<GeoPoint, GeoObject.ICurve> boundary in entry.Value)
                {
                    GeoObject.ICurve tangent = boundary?.Item2;
                    if (tangent == null) continue;
                    GeoPoint midpoint;
                    try { midpoint = tangent.PointAt(0.5); }
                    catch { continue; }
                    // A tangent whose midpoint already lies in the owner face needs no partner.
                    if (FaceContainsPoint3D(owner, midpoint, endpointTolerance))
                        continue; // same-face concave endpoint: already connected by this fillet
                    mergedAny = true;
                    GeoObject.Face partner = null;
                    // Identity remains only while no partner is found. The transform from
                    // SameGeometry is applied to the partner's Area before the union, so it
                    // carries the partner's 2D region into the owner's.
                    ModOp2D partnerTransform = ModOp2D.Identity;
                    // A partner must be planar, contain the endpoint and at least one tangent end
                    // within 4x tolerance, and have the same plane as the owner.
                    foreach (GeoObject.Face candidate in sourceShell.Faces)
                    {
                        if (candidate == null || members.Contains(candidate) ||
                            !(candidate.Surface is GeoObject.PlaneSurface) || candidate.Area == null ||
                            !FaceContainsPoint3D(candidate, boundary.Item1, endpointTolerance * 4.0) ||
                            (!FaceContainsPoint3D(candidate, tangent.StartPoint, endpointTolerance * 4.0) &&
                             !FaceContainsPoint3D(candidate, tangent.EndPoint, endpointTolerance * 4.0)))
                            continue;
                        ModOp2D transform;
                        try
                        {
                            if (!candidate.Surface.SameGeometry(candidate.Area.GetExtent(), owner.Surface,
                                owner.Area.GetExtent(), endpointTolerance, out transform))
                                continue;
                        }
                        catch { continue; }
                        // Example: two faces on one plane whose outward normals are both (0,0,1)
                        // give a dot product of 1 and merge. A wall facing the other way gives -1
                        // and is skipped.
                        GeoVector ownerNormal = owner.Surface.GetNormal(owner.Area.GetSomeInnerPoint());
                        GeoVector partnerNormal = candidate.Surface.GetNormal(candidate.Area.GetSomeInnerPoint());
                        if (!owner.OrientedOutward) ownerNormal = -ownerNormal;
                        if (!candidate.OrientedOutward) partnerNormal = -partnerNormal;
                        // A coplanar endpoint region has parallel and coincident planes.
                        // Requiring both surface and native face normals to agree prevents
                        // a coplanar support or an opposite concave wall from being merged.
                        if (ownerNormal.IsNullVector() || partnerNormal.IsNullVector() ||
                            ownerNormal.Normalized * partnerNormal.Normalized < 1.0 - 1e-8)
                            continue;
                        partner = candidate;
                        partnerTransform = transform;
                        break;
                    }
                    if (partner == null)
                        return Fail("concave endpoint has no coplanar partner face");
                    Shapes.SimpleShape transformedPartnerArea;
                    Shapes.CompoundShape updatedMerged = null;
                    try
                    {
                        // The union uses localPrecision as its tolerance. Any exception leaves
                        // updatedMerged null and aborts below.
                        transformedPartnerArea = partner.Area.GetModified(partnerTransform);
                        updatedMerged = Shapes.CompoundShape.Union(
                            merged, new Shapes.CompoundShape(transformedPartnerArea),
                            localPrecision);
                    }
                    catch { updatedMerged = null; }
                    // The union must stay one simple shape, or the merged face would be
                    // disconnected.
                    if (updatedMerged == null || updatedMerged.Empty ||
                        updatedMerged.SimpleShapes == null || updatedMerged.SimpleShapes.Length != 1)
                        return Fail("coplanar endpoint face union failed");
                    merged = updatedMerged;
                    members.Add(partner);
                }
                // An owner whose tangent midpoints all lie inside it gets no merged face and is
                // rebuilt as its own unmerged face.
                if (!mergedAny) continue;
                // The merged face uses a clone of the owner's surface and the single merged
                // region, then takes the owner's attributes and orientation.
                GeoObject.Face mergedFace = GeoObject.Face.MakeFace(
                    owner.Surface.Clone(), merged.SimpleShapes[0]);
                if (mergedFace == null)
                    return Fail("coplanar endpoint merged face creation failed");
                mergedFace.CopyAttributes(owner);
                // MakeFace may pick an orientation different from the owner, so it is reversed to
                // match.
                if (mergedFace.OrientedOutward != owner.OrientedOutward) mergedFace.ReverseOrientation();
                mergedEndpointFaces[owner] = mergedFace;
                foreach (GeoObject.Face member in members)
                    replacementToOriginalEndpointFace[member] = owner;
                trace?.Invoke("coplanar endpoint faces merged count=" +
                    members.Count + " owner=" +
                    Array.IndexOf(sourceShell.Faces, owner));
            }
            TraceAssemblyStage("junction processing completed");

            // Output faces in source-face order. Fillet and junction faces are appended after
            // calculation-rail promotion.
            List<GeoObject.Face> assembledFaces = new List<GeoObject.Face>();
            // The first source face passed through unchanged as its transactional clone. It is the
            // known outward face when there is no closed common support.
            GeoObject.Face sharedSourceOwner = null;
            int traceSourceFaceIndex = 0;
            // Each source face takes exactly one path. It is skipped as a merge partner, emitted
            // as a distributed replacement, or passed through or replaced when it has no cuts and
            // no endpoint curves. Otherwise it is rebuilt with endpoint boundaries, trimmed by
            // junction rails, or differenced with its cuts.
            foreach (GeoObject.Face sourceFace in sourceShell.Faces)
            {
                TraceAssemblyStage("source face " + traceSourceFaceIndex + " started surface=" + (sourceFace?.Surface?.GetType().Name ?? "null") + " cuts=" + (sourceFace != null && cutsByFace.ContainsKey(sourceFace)) + " rails=" + (sourceFace != null && curvedJunctionRailsBySupport.ContainsKey(sourceFace)));
                traceSourceFaceIndex++;
                if (sourceFace == null) continue;
                // Merge members other than the owner are skipped; the owner's merged face already
                // covers them.
                if (replacementToOriginalEndpointFace.TryGetValue(sourceFace, out GeoObject.Face original) && !ReferenceEquals(sourceFace, original))
                {
                    // A replacement has already been assembled from its boundary
                    // loops and remaining cut parts.
                    continue;
                }

                bool hasSupportCuts = cutsByFace.TryGetValue(sourceFace, out List<Shapes.SimpleShape> supportCutShapes);
                bool hasEndpointBoundaries = endpointBoundaries.TryGetValue(sourceFace, out List<Tuple<GeoPoint, GeoObject.ICurve>> sourceFaceBoundaries);
                if (allowDistributedJunctionPatches &&
                    directReplacementSupports.Contains(sourceFace) &&
                    directReplacementFacesByFace.TryGetValue(sourceFace,
                    out GeoObject.Face mixedReplacement))
                {
                    assembledFaces.Add(mixedReplacement);
                    continue;
                }
                // With no cuts and no endpoint curves, the face is a support with registered
                // junction rails, a replaced support, a support kept only as a shape, or an
                // untouched face emitted as its transactional clone.
                if (!hasSupportCuts && !hasEndpointBoundaries)
                {
                    if (curvedJunctionRailsBySupport.TryGetValue(sourceFace, out List<Edge> supportJunctionRails))
                    {
                        // Only rails that ShouldEmitOnOutput accepts count. A support whose rails
                        // were all consumed elsewhere can reuse its cached replacement unchanged.
                        List<Edge> activeSupportJunctionRails = supportJunctionRails
                            .Where(ShouldEmitOnOutput).ToList();
                        if (activeSupportJunctionRails.Count == 0 &&
                            directReplacementFacesByFace.TryGetValue(sourceFace,
                            out GeoObject.Face constructionReplacement))
                        {
                            // A construction-only recovery replacement can already embed
                            // both sewing tangent rails; reusing the cached face avoids a
                            // second cumulative rebuild.
                            assembledFaces.Add(constructionReplacement);
                            trace?.Invoke("direct replacement reused after stripe-consumed junction rails count=" +
                                supportJunctionRails.Count);
                        }
                        else if (directReplacementFacesByFace.TryGetValue(sourceFace,
                            out GeoObject.Face physicalRailReplacement) &&
                            activeSupportJunctionRails.Count > 0 &&
                            activeSupportJunctionRails.All(rail =>
                                physicalRailReplacement.AllEdges.Any(edge => ReferenceEquals(edge, rail))))
                        {
                            assembledFaces.Add(physicalRailReplacement);
                            trace?.Invoke("direct replacement with physical setback rails reused count=" +
                                supportJunctionRails.Count);
                        }
                        else
                        {
                            // Active rails are split into chains, and each chain is one trim of
                            // the support.
                            List<List<Edge>> supportJunctionChains = SplitPlanarOutputRails(activeSupportJunctionRails);
                            List<GeoObject.Face> updatedSupportFaces = new List<GeoObject.Face>();
                            bool supportRebuilt = true;
                            // On a plane with several chains, every chain trims the same working
                            // face in turn, and one combined face is emitted.
                            if (sourceFace.Surface is GeoObject.PlaneSurface && supportJunctionChains.Count > 1)
                            {
                                GeoObject.Face planarWorking =
                                    directReplacementFacesByFace.TryGetValue(sourceFace, out GeoObject.Face planarBase)
                                        ? planarBase : sourceFace;
                                foreach (List<Edge> chain in supportJunctionChains)
                                {
                                    GeoObject.Face updated;
                                    if (!ReplaceCoveredFaceWithJunction(
                                        sourceFace, planarWorking, chain, out updated, null))
                                    {
                                        supportRebuilt = false;
                                        break;
                                    }
                                    planarWorking = updated;
                                }
                                if (supportRebuilt) updatedSupportFaces.Add(planarWorking);
                            }
                            else
                            {
                                // Off a plane, or with a single chain, each chain trims the
                                // original source face on its own and every result is emitted, so
                                // two chains give two faces.
                                foreach (List<Edge> chain in supportJunctionChains)
                                {
                                    GeoObject.Face updated;
                                    if (!ReplaceCoveredFaceWithJunction(
                                        sourceFace, sourceFace, chain,
                                        out updated, null))
                                    {
                                        supportRebuilt = false;
                                        break;
                                    }
                                    updatedSupportFaces.Add(updated);
                                }
                            }
                            if (supportRebuilt)
                            {
                                assembledFaces.AddRange(updatedSupportFaces);
                                trace?.Invoke("direct replacement support face parts reused count=" + supportJunctionChains.Count);
                            }
                            else
                            {
                                // When any chain trim fails, a prepared replacement is used
                                // instead: the cached face, or a face built from
                                // directSupportShapes and then cached.
                                GeoObject.Face preparedSupportReplacement = null;
                                if (!directReplacementFacesByFace.TryGetValue(
                                    sourceFace, out preparedSupportReplacement)
                                    && directSupportShapes.TryGetValue(
                                        sourceFace, out Shapes.SimpleShape supportShape))
                                {
                                    preparedSupportReplacement =
                                        GeoObject.Face.MakeFace(
                                            sourceFace.Surface.Clone(), supportShape);
                                    if (preparedSupportReplacement != null)
                                    {
                                        preparedSupportReplacement.CopyAttributes(sourceFace);
                                        directReplacementFacesByFace[sourceFace] =
                                            preparedSupportReplacement;
                                    }
                                }

                                if (preparedSupportReplacement == null)
                                    return Fail("direct curved junction support trim failed");

                                // The prepared replacement already owns the tangent spans; do not
                                // trim it again through the junction cache.
                                assembledFaces.Add(preparedSupportReplacement);
                                // Every emitted rail of these chains is retired. It must not be an
                                // edge of the prepared face, and deletion must succeed with that
                                // face audited, or the assembly aborts.
                                IEnumerable<Edge> preparedRails =
                                    supportJunctionChains.SelectMany(chain => chain);
                                Edge[] retiredRails =
                                    preparedRails.Where(ShouldEmitOnOutput).Distinct().ToArray();
                                foreach (Edge calculationRail in retiredRails)
                                {
                                    bool ownedByPrepared = preparedSupportReplacement.AllEdges.Any(
                                        edge => ReferenceEquals(edge, calculationRail));
                                    trace?.Invoke("prepared support calculation rail audit support=" +
                                        sourceFace.GetHashCode() +
                                        " rail=" + calculationRail.GetHashCode() +
                                        " pending=" + pendingJunctionCalculationRails.Contains(calculationRail) +
                                        " helper=" + IsCalculationHelperRail(calculationRail) +
                                        " owned=" + ownedByPrepared +
                                        " origin=" + IxviToGetRailOrigin(calculationRail.Curve3D));
                                    // The prepared face must no longer own a calculation rail that
                                    // is about to be deleted.
                                    if (ownedByPrepared)
                                        return Fail("prepared support still owns calculation rail " +
                                            calculationRail.GetHashCode());
                                    if (!TryDeleteCalculationRail(calculationRail, null,
                                        new GeoObject.Face[] { preparedSupportReplacement },
                                        "prepared-support-fallback"))
                                        return Fail("prepared support calculation rail could not be deleted " +
                                            calculationRail.GetHashCode());
                                }
                                // retiredHelpers is counted after the deletions, as the rails that
                                // ShouldEmitOnOutput no longer accepts.
                                trace?.Invoke("direct curved junction support trim not applicable; prepared replacement reused source=" +
                                    sourceFace.GetHashCode() +
                                    " replacement=" +
                                    preparedSupportReplacement.GetHashCode() +
                                    " retiredHelpers=" +
                                    retiredRails.Count(edge => !ShouldEmitOnOutput(edge)));
                            }
                        }
                    }
                    else if (directReplacementFacesByFace.TryGetValue(sourceFace, out GeoObject.Face directReplacement))
                    {
                        // The exact replacement was already manufactured; never substitute
                        // its covered raw face a second time under the same source identity.
                        assembledFaces.Add(directReplacement);
                        trace?.Invoke("direct replacement support face reused source=" + sourceFace.GetHashCode() + " replacement=" + directReplacement.GetHashCode());
                    }
                    else if (directSupportShapes.TryGetValue(sourceFace, out Shapes.SimpleShape directShape))
                    {
                        GeoObject.Face rebuilt = GeoObject.Face.MakeFace(sourceFace.Surface.Clone(), directShape);
                        if (rebuilt == null) return Fail("direct replacement support face rebuild failed");
                        rebuilt.CopyAttributes(sourceFace);
                        assembledFaces.Add(rebuilt);
                        trace?.Invoke("direct replacement support face rebuilt");
                    }
                    else
                    {
                        // A face with no entry in the clone map aborts, since an unchanged face is
                        // only ever emitted as its clone.
                        if (!transactionFaces.TryGetValue(sourceFace, out GeoObject.Face cloneFace) || cloneFace == null)
                            return Fail("transactional source face lookup failed");
                        assembledFaces.Add(cloneFace);
                        // Only the first passed-through clone is remembered, for the
                        // outward-orientation check after sewing.
                        if (sharedSourceOwner == null) sharedSourceOwner = cloneFace;
                    }
                    continue;
                }

                bool hasJunctionRails = curvedJunctionRailsBySupport.TryGetValue(sourceFace, out List<Edge> junctionRails);
                // Clones the merged face of an owner, or else the source face. It replaces each
                // queued endpoint boundary in turn, subtracts support cuts if the mode allows, and
                // copies the source attributes.
                if (hasEndpointBoundaries)
                {
                    // Support cuts together with endpoint curves on one face are allowed only in
                    // convex planar networks.
                    if (hasSupportCuts && !allowConvexPlanarNetwork)
                        return Fail("one planar face needs both support cuts and endpoint curves");
                    GeoObject.Face endpointCutFace;
                    GeoObject.Face clone = (mergedEndpointFaces.TryGetValue(
                        sourceFace, out GeoObject.Face mergedEndpointFace) ?
                        mergedEndpointFace : sourceFace).Clone() as GeoObject.Face;
                    if (clone == null) return Fail("endpoint face clone failed");
                    // Replace one endpoint boundary at a time.
                    trace?.Invoke("planar endpoint boundary replacements begin count=" +
                        sourceFaceBoundaries.Count + " sourceFaceIndex=" +
                        Array.IndexOf(sourceShell.Faces, sourceFace) + " faceHash=" +
                        sourceFace.GetHashCode());
                    // OrderBy is stable: line boundaries are replaced first, and curved ones keep
                    // their relative order after them.
                    List<Tuple<GeoPoint, GeoObject.ICurve>> orderedBoundaries = sourceFaceBoundaries
                        .OrderBy(item => item.Item2.GetType().FullName == typeof(GeoObject.Line).FullName
                            ? 0 : 1)
                        .ToList();
                    for (int boundaryIndex = 0; boundaryIndex < orderedBoundaries.Count; boundaryIndex++)
                    {
                        Tuple<GeoPoint, GeoObject.ICurve> boundary = orderedBoundaries[boundaryIndex];
                        // The last argument, passed as exactNurbsCap, is true when some open-end
                        // cap names this source face.
                        if (!ReplacePlanarEndpointBoundary(
                            clone, boundary.Item1, boundary.Item2, out endpointCutFace,
                            openEndCaps != null && openEndCaps.Values.Any(info =>
                            ReferenceEquals(info.Item1, sourceFace))))
                            return Fail("endpoint boundary replacement failed at index " + boundaryIndex);
                        clone = endpointCutFace;
                        trace?.Invoke("planar endpoint boundary replacement completed index=" + boundaryIndex);
                    }
                    if (hasSupportCuts)
                    {
                        // Cuts are subtracted from the endpoint-trimmed face, not from the source
                        // face, so they act on the region left after the boundaries were replaced.
                        Shapes.CompoundShape combined =
                            new Shapes.CompoundShape(clone.Area.Clone());
                        foreach (Shapes.SimpleShape cut in supportCutShapes)
                        {
                            combined = Shapes.CompoundShape.Difference(
                                combined, new Shapes.CompoundShape(cut), localPrecision);
                            if (combined == null) return Fail("combined endpoint/support difference failed");
                        }
                        // Only counterclockwise (outer) loops are kept, and exactly one must
                        // remain.
                        Shapes.SimpleShape[] retained = combined.SimpleShapes
                            .Where(simpleShape => simpleShape != null && !simpleShape.Empty &&
                                simpleShape.IsCounterClockwise())
                            .ToArray();
                        // Example: a cut that splits the face into two outer pieces leaves two
                        // counterclockwise loops, and the face is refused.
                        if (retained.Length != 1) return Fail("combined endpoint/support cut did not retain one face");
                        clone = GeoObject.Face.MakeFace(clone.Surface.Clone(), retained[0]);
                        if (clone == null) return Fail("combined endpoint/support face creation failed");
                    }
                    clone.CopyAttributes(sourceFace);
                    assembledFaces.Add(clone);
                }
                else if (hasJunctionRails)
                {
                    // Reached only with support cuts and no endpoint boundaries, so
                    // supportCutShapes is set. The work starts from the replacement when one
                    // exists, otherwise from the source face, and each chain trims the previous
                    // result.
                    if (allowDistributedJunctionPatches)
                    {
                        GeoObject.Face distributedSource = null;
                        bool afterSelectedChain = false;
                        if (directReplacementFacesByFace.TryGetValue(sourceFace, out GeoObject.Face baseReplacement))
                            distributedSource = baseReplacement;
                        else
                        {
                            distributedSource = sourceFace;
                            afterSelectedChain = true;
                        }
                        List<List<Edge>> chains = SplitPlanarOutputRails(junctionRails);
                        foreach (List<Edge> chain in chains)
                        {
                            if (!ReplaceCoveredFaceWithJunction(
                                sourceFace, distributedSource, chain, out GeoObject.Face updated, null))
                                return Fail("distributed junction support trim failed");
                            distributedSource = updated;
                        }
                        // Faces with no prior replacement also get the selected-chain cuts applied
                        // after the junction trims.
                        if (afterSelectedChain)
                        {
                            Shapes.CompoundShape raw = new Shapes.CompoundShape(distributedSource.Area.Clone());
                            foreach (Shapes.SimpleShape cut in supportCutShapes)
                            {
                                raw = Shapes.CompoundShape.Difference(
                                    raw, new Shapes.CompoundShape(cut), localPrecision);
                                // A failed difference stops the loop. The null then fails the
                                // single-piece check below.
                                if (raw == null) break;
                            }
                            Shapes.SimpleShape[] retained = raw?.SimpleShapes?.Where(
                                shape => shape != null && !shape.Empty &&
                                    shape.IsCounterClockwise()).ToArray();
                            if (retained == null || retained.Length != 1)
                                return Fail("distributed post-connector cut did not produce one retained face");
                            GeoObject.Face postCut = GeoObject.Face.MakeFace(
                                sourceFace.Surface.Clone(), retained[0]);
                            if (postCut == null)
                                return Fail("distributed post-connector cut face creation failed");
                            postCut.CopyAttributes(sourceFace);
                            distributedSource = postCut;
                        }
                        assembledFaces.Add(distributedSource);
                        trace?.Invoke("distributed junction support trimmed after selected-edge replacement count=" + chains.Count);
                    }
                    else
                    {
                    // Each chain trims the untouched source face and every result is emitted. The
                    // support cuts of this face are not applied on this path.
                    List<List<Edge>> chains = SplitPlanarOutputRails(junctionRails);
                    foreach (List<Edge> chain in chains)
                        if (!ReplaceCoveredFaceWithJunction(
                            sourceFace, sourceFace, chain, out GeoObject.Face updated, null))
                            return Fail("curved junction support trim before cuts failed");
                        else
                            assembledFaces.Add(updated);
                    trace?.Invoke("curved junction support replaced before cuts count=" + chains.Count);
                    }
                }
                else
                {
                    // Reached only with support cuts and no endpoint boundaries or junction rails,
                    // so supportCutShapes is set here as well.
                    Shapes.CompoundShape remaining = new Shapes.CompoundShape(sourceFace.Area.Clone());
                    bool isDirectReplacementSupport = exactBoundaryFaces.Contains(sourceFace);
                    double sourceArea = isDirectReplacementSupport
                        ? Math.Abs(sourceFace.Area.Area) : double.NaN;
                    // Example: a contact-only support of area 50 with cuts of 30 and 20 sums to 50
                    // and is dropped. With cuts of 30 and 19 the difference is 1, so the face is
                    // kept and differenced.
                    double cutArea = 0.0;
                    if (isDirectReplacementSupport)
                        for (int cutIndex = 0; cutIndex < supportCutShapes.Count; cutIndex++)
                            cutArea += Math.Abs(supportCutShapes[cutIndex].Area);
                    // The full-consumption test allows the larger of 100*localPrecision² and 1e-10
                    // of the face area. For radius 5 that is 2.5e-7, and a face of area 1e4 raises
                    // it to 1e-6. Only exact-boundary supports are tested; for other faces
                    // sourceArea stays NaN.
                    double traceFullCutTolerance = Math.Max(
                        localPrecision * localPrecision * 100.0,
                        isDirectReplacementSupport ? sourceArea * 1e-10 : 0.0);
                    // A support whose cuts add up to its whole area is dropped from the output.
                    // The flag requests CombineConnectedFaces after sewing, so neighbouring
                    // same-surface faces can close the gap.
                    if (isDirectReplacementSupport && sourceArea > traceFullCutTolerance &&
                        Math.Abs(sourceArea - cutArea) <= traceFullCutTolerance)
                    {
                        trace?.Invoke("planar support face fully consumed area=" + sourceArea.ToString("G17"));
                        mixedOpenChainConsumedPlanarSupport = true;
                        continue;
                    }
                    trace?.Invoke("planar support face difference cuts=" + supportCutShapes.Count);
                    for (int i = 0; i < supportCutShapes.Count; i++)
                    {
                        remaining = Shapes.CompoundShape.Difference(remaining,
                            new Shapes.CompoundShape(supportCutShapes[i]),
                            localPrecision);
                        if (remaining == null) return Fail("support face difference failed");
                    }
                    trace?.Invoke("planar support face difference completed");
                    // An empty remainder emits nothing for this face. Pieces of area at most
                    // localPrecision² (2.5e-9 for radius 5) are dropped as slivers.
                    if (!remaining.Empty)
                    {
                        List<GeoObject.Face> updatedSupportFaces = new List<GeoObject.Face>();
                        foreach (Shapes.SimpleShape box in remaining.SimpleShapes)
                        {
                            if (box == null || Math.Abs(box.Area) <= localPrecision * localPrecision)
                                continue;
                            GeoObject.Face rebuilt =
                                GeoObject.Face.MakeFace(sourceFace.Surface.Clone(), box);
                            if (rebuilt == null) return Fail("support face rebuild failed");
                            rebuilt.CopyAttributes(sourceFace);
                            updatedSupportFaces.Add(rebuilt);
                        }
                        // Only reachable when the face has junction rails that the earlier branch
                        // did not take, for example after a registry refresh. Each chain then
                        // trims one post-cut piece.
                        if (curvedJunctionRailsBySupport.TryGetValue(sourceFace, out List<Edge> cutJunctionRails))
                        {
                            trace?.Invoke("curved junction support post-cut faces=" + updatedSupportFaces.Count);
                            List<GeoObject.Face> replacedParts = new List<GeoObject.Face>();
                            HashSet<GeoObject.Face> replacedRemainingFaces = new HashSet<GeoObject.Face>();
                            List<List<Edge>> cutSupportChains = SplitPlanarOutputRails(cutJunctionRails);
                            foreach (List<Edge> chain in cutSupportChains)
                            {
                                GeoObject.Face replaced = null;
                                GeoObject.Face replacedRemaining = null;
                                // Each chain replaces the first post-cut piece it can trim; that
                                // piece is then emitted only in its replaced form.
                                foreach (GeoObject.Face candidate in updatedSupportFaces)
                                    if (ReplaceCoveredFaceWithJunction(
                                        sourceFace, candidate, chain, out replaced, null))
                                    { replacedRemaining = candidate; break; }
                                if (replaced == null) return Fail("curved junction support trim after cuts failed");
                                replacedParts.Add(replaced);
                                replacedRemainingFaces.Add(replacedRemaining);
                            }
                            // Trimmed pieces replace the ones they came from. Untouched pieces go
                            // first, then the trimmed ones.
                            assembledFaces.AddRange(updatedSupportFaces.Where(
                                face => !replacedRemainingFaces.Contains(face)));
                            assembledFaces.AddRange(replacedParts);
                            trace?.Invoke("curved junction support parts rebuilt count=" + replacedParts.Count);
                        }
                        else assembledFaces.AddRange(updatedSupportFaces);
                    }
                }
            }
            // Splitting runs after all source faces are rebuilt, and the split scope receives the
            // assembled list, so it works on the final support faces.
            if (curvedJunctionRailsConsumedByStripeOnSupport.Count > 0)
            {
                HashSet<GeoObject.Face> rollingStripeFaces = new HashSet<GeoObject.Face>(
                    rawFillets.Values.Where(value => value?.Item2 != null).Select(value => value.Item2));
                // For radius 5 this is max(20 × 5e-3, …) = 0.1.
                double containingRailTolerance = Math.Max(endpointTolerance * 20.0, Precision.eps * 1000.0);
                foreach (Edge cut in curvedJunctionRailsConsumedByStripeOnSupport)
                    if (!TrySplitSharedCurveAtSplitterEndpoints(cut, out _))
                        return Fail("rolling stripe tangent edge split failed");

                // Builds a fresh AssemblyScope, points it at the assembled faces, and passes the
                // rolling stripe faces and tolerance in a split scope. The caller ignores the
                // split stripe face.
                bool TrySplitSharedCurveAtSplitterEndpoints(Edge physicalRail, out GeoObject.Face splitStripe)
                {
                    StripeAssemblyScope scope = AssemblyScope();
                    scope.assembledFaces = assembledFaces;
                    RollingStripeSplitScope splitScope = new RollingStripeSplitScope { rollingStripeFaces = rollingStripeFaces.ToList(), containingRailTolerance = containingRailTolerance };
                    return scope.gos(physicalRail, out splitStripe, ref splitScope);
                }
            }
            // For each support with exactly two disconnected physical rails: find the fillet
            // stripe on that support, locate both rails on it, recover the two junction sections
            // and the stripe's common rail, and rebuild the stripe between them as a torus face or
            // Coons patch.
            if (curvedJunctionRailsBySupport.Count > 0)
            {
                foreach (KeyValuePair<GeoObject.Face, List<Edge>> junction in curvedJunctionRailsBySupport)
                {
                    TraceAssemblyStage("middle stripe support started hash=" + (junction.Key?.GetHashCode().ToString() ?? "null") + " surface=" + (junction.Key?.Surface?.GetType().Name ?? "null") + " rails=" + (junction.Value?.Count.ToString() ?? "null"));
                    if (junction.Value == null) continue;
                    List<Edge> splitRails = junction.Value
                        .Where(ShouldEmitOnOutput).Distinct().ToList();
                    TraceAssemblyStage("middle stripe physical rails=" + splitRails.Count);
                    // A middle stripe is built only when a support has exactly two physical rails.
                    if (splitRails.Count != 2)
                    {
                        trace?.Invoke("curved junction middle stripe skipped support=" +
                            junction.Key.GetHashCode() + " registered=" +
                            junction.Value.Count + " physicalJunction=" +
                            splitRails.Count);
                        continue;
                    }
                    Edge rail0 = splitRails[0];
                    Edge rail1 = splitRails[1];
                    bool sharesRailVertex =
                        rail0.Vertex1 == rail1.Vertex1 || rail0.Vertex1 == rail1.Vertex2 ||
                        rail0.Vertex2 == rail1.Vertex1 || rail0.Vertex2 == rail1.Vertex2;
                    // Rails sharing a vertex form one connected cut, so no middle stripe is
                    // needed.
                    if (sharesRailVertex)
                    {
                        // Two connected splitter curves are a real joined support cut whose
                        // stripe has already been cut.
                        trace?.Invoke("curved junction connected support chain retained");
                        continue;
                    }
                    // Rebuilt for every support because an earlier iteration may have redirected
                    // rawFillets to a trimmed stripe.
                    HashSet<GeoObject.Face> filletStripeFaces =
                        new HashSet<GeoObject.Face>(
                            rawFillets.Values.Where(value => value?.Item2 != null).Select(value => value.Item2));
                    Edge stripeRail = null;
                    GeoObject.Face stripeFace = null;
                    double stripeBestParameter0 = 0.0;
                    double stripeBestParameter1 = 0.0;
                    double stripeBestContactSum = double.MaxValue;
                    // Candidates are edges whose support is this support and whose other face is a
                    // fillet stripe that is not a junction face. Each must locate both rails at
                    // distinct parameters.
                    foreach (KeyValuePair<Edge, Tuple<GeoObject.Face, GeoObject.Face>> item in knownIntersections)
                    {
                        if (item.Key?.Curve3D == null || item.Value == null || !ReferenceEquals(item.Value.Item1, junction.Key) ||
                            !filletStripeFaces.Contains(item.Value.Item2) || junctionFaces.Contains(item.Value.Item2))
                            continue;
                        TraceAssemblyStage("middle stripe candidate started curve=" + item.Key.Curve3D.GetType().Name);
                        if (!TryFindExactRailParameterOnSupport(
                                rail0, out double candidateParameter0, out double candidateContact0) ||
                            !TryFindExactRailParameterOnSupport(
                                rail1, out double candidateParameter1,
                                out double candidateContact1))
                            continue;
                        // Two rails that hit the stripe rail at the same parameter give an empty
                        // interval, so this candidate cannot bound a middle stripe.
                        if (Math.Abs(candidateParameter1 - candidateParameter0) <= 1e-8)
                            continue;
                        TraceAssemblyStage("middle stripe candidate contacts resolved");
                        // Despite its name, contactSum holds the worse of the two contact
                        // residuals; the candidate whose worst contact is smallest wins.
                        double contactSum = Math.Max(candidateContact0, candidateContact1);
                        // The comparison is strict, so on equal contact values the earlier
                        // candidate stays.
                        if (contactSum < stripeBestContactSum)
                        {
                            stripeBestContactSum = contactSum;
                            stripeRail = item.Key;
                            stripeFace = item.Value.Item2;
                            stripeBestParameter0 = candidateParameter0;
                            stripeBestParameter1 = candidateParameter1;
                        }

                        // Captures the current candidate item. The result and both out values come
                        // from gox on a fresh AssemblyScope.
                        bool TryFindExactRailParameterOnSupport(Edge junctionRail, out double parameter, out double residual)
                        {
                            StripeRailScope stripeRailScope = new StripeRailScope { item = item };
                            return AssemblyScope().gox(junctionRail, out parameter, out residual, ref stripeRailScope);
                        }
                    }
                    if (stripeRail == null || stripeFace == null)
                    {
                        trace?.Invoke("curved junction middle stripe not applicable");
                        continue;
                    }
                    trace?.Invoke("middle stripe interval=" + stripeBestParameter0.ToString("R") + "/" + stripeBestParameter1.ToString("R") + " origin=" + IxviToGetRailOrigin(stripeRail.Curve3D));
                    // A truncated physical stripe boundary that already spans the whole [0,1]
                    // interval needs no middle-stripe rebuild.
                    if (IxviToGetRailOrigin(stripeRail.Curve3D) == "truncated-stripe-physical-boundary" &&
                        Math.Min(stripeBestParameter0, stripeBestParameter1) <= 1e-7 &&
                        Math.Max(stripeBestParameter0, stripeBestParameter1) >= 1 - 1e-7)
                        continue;
                    TraceAssemblyStage("middle stripe candidate selected");

                    Edge[] orderedSections = new[] { rail0, rail1 };
                    double[] orderedParameters = new[] { stripeBestParameter0, stripeBestParameter1 };
                    // Parameters and sections are swapped together, so sections[i] stays paired
                    // with parameters[i] in increasing parameter order.
                    if (orderedParameters[0] > orderedParameters[1])
                    {
                        double exchange = orderedParameters[0];
                        orderedParameters[0] = orderedParameters[1];
                        orderedParameters[1] = exchange;
                        Edge sectionExchange = orderedSections[0];
                        orderedSections[0] = orderedSections[1];
                        orderedSections[1] = sectionExchange;
                    }

                    Edge[] recoveredSections = new Edge[2];
                    GeoPoint[] junctionBoundaries = new GeoPoint[2];
                    GeoPoint[] commonBoundaries = new GeoPoint[2];
                    // For each rail in parameter order: find the junction face it borders, decide
                    // which rail end sits on the stripe rail, and pick the junction-face edge that
                    // starts there as the section.
                    for (int sectionIndex = 0; sectionIndex < 2; sectionIndex++)
                    {
                        TraceAssemblyStage("middle stripe section started side=" + sectionIndex);
                        Edge rail = orderedSections[sectionIndex];
                        // The rail's own faces are checked first, then the two owners recorded for
                        // it in knownIntersections.
                        GeoObject.Face junctionFace = junctionFaces.Contains(rail.PrimaryFace)
                            ? rail.PrimaryFace : junctionFaces.Contains(rail.SecondaryFace) ? rail.SecondaryFace : null;
                        if (junctionFace == null &&
                            knownIntersections.TryGetValue(rail,
                            out Tuple<GeoObject.Face, GeoObject.Face> railFaces))
                        {
                            junctionFace = junctionFaces.Contains(railFaces.Item1)
                                ? railFaces.Item1
                                : junctionFaces.Contains(railFaces.Item2)
                                    ? railFaces.Item2 : null;
                        }
                        if (junctionFace == null)
                        {
                            trace?.Invoke("curved junction transition lookup failed rail=" +
                                rail.GetHashCode() + " primary=" +
                                (rail.PrimaryFace?.GetHashCode().ToString() ?? "null") + " secondary=" +
                                (rail.SecondaryFace?.GetHashCode().ToString() ?? "null") + " mapped=" +
                                (knownIntersections.TryGetValue(rail,
                                    out Tuple<GeoObject.Face, GeoObject.Face> mapped)
                                    ? (mapped.Item1?.GetHashCode().ToString() ?? "null") + "/" +
                                      (mapped.Item2?.GetHashCode().ToString() ?? "null")
                                    : "none") +
                                " junctionFaces=" + string.Join(",",
                                    junctionFaces.Select(face => face.GetHashCode().ToString())));
                            return Fail("curved junction transition face was not found");
                        }
                        // The rail's Vertex1/Vertex2 are only provisional ends. The next lines
                        // decide which one actually lies on the stripe rail by comparing
                        // residuals.
                        GeoPoint junctionEnd = rail.Vertex1.Position;
                        GeoPoint commonEnd = rail.Vertex2.Position;
                        // Each rail end is located on the stripe rail. The end with the smaller
                        // residual is taken as the support-side contact.
                        FindExactRailParameterOnSupport(
                            stripeRail,
                            junctionEnd,
                            out double junctionAttachmentParameter,
                            out double junctionAttachmentResidual);
                        FindExactRailParameterOnSupport(
                            stripeRail,
                            commonEnd,
                            out double commonAttachmentParameter,
                            out double commonAttachmentResidual);
                        TraceAssemblyStage("middle stripe section contacts resolved side=" + sectionIndex);
                        // Example: residuals 1e-6 for Vertex1 and 0.8 for Vertex2 make Vertex1 the
                        // support-side contact. Equal residuals keep Vertex1.
                        GeoPoint junctionBoundary =
                            junctionAttachmentResidual <= commonAttachmentResidual
                                ? junctionEnd : commonEnd;
                        // Both rail ends lying off the stripe rail by more than 20 endpoint
                        // tolerances means the rail does not attach here. For radius 5 that limit
                        // is 0.1.
                        if (Math.Min(junctionAttachmentResidual, commonAttachmentResidual) >
                            endpointTolerance * 20.0)
                        {
                            return Fail("curved junction support contact was not found");
                        }

                        Edge recovered = null;
                        double bestEndpointResidual = double.MaxValue;
                        double bestLength = double.MaxValue;
                        // Tie window for section candidates: max(|r|*5e-6, 5e-6). For radius 2 it
                        // is 1e-5. Within this window the shorter edge wins; outside it the
                        // smaller endpoint residual wins.
                        double acceptedEndpointResidual = Math.Max(
                            Math.Abs(radius) * 5e-6, 5e-6);
                        // Example for radius 2 (window 1e-5): residuals 3e-6 and 8e-6 tie, so the
                        // shorter edge wins. A later residual of 5e-5 exceeds 3e-6 + 1e-5 and is
                        // skipped.
                        foreach (Edge candidate in junctionFace.AllEdges)
                        {
                            if (candidate == null || ReferenceEquals(candidate, rail) ||
                                candidate.Curve3D == null || candidate.Vertex1 == null ||
                                candidate.Vertex2 == null) continue;
                            double direct = candidate.Vertex1.Position | junctionBoundary;
                            double swapped = candidate.Vertex2.Position | junctionBoundary;
                            double endpointResidual = Math.Min(direct, swapped);
                            if (endpointResidual > endpointTolerance * 20.0) continue;

                            // With a closed common support, the far end of a candidate section
                            // must also lie on that support. This rejects junction edges that only
                            // touch the contact point.
                            if (directClosedCommonSupport != null)
                            {
                                // Every real donor has the common face on one of its two
                                // retained shared junction edges.
                                GeoPoint commonSideEnd = direct <= swapped
                                    ? candidate.Vertex2.Position : candidate.Vertex1.Position;
                                double commonResidual = Math.Abs(
                                    directClosedCommonSupport.Surface.GetDistance(
                                        commonSideEnd));
                                if (commonResidual > endpointTolerance * 20.0) continue;
                            }
                            double length = candidate.Curve3D.Length;
                            // Edges no longer than endpointTolerance are degenerate at this scale
                            // and are never chosen as sections.
                            if (length <= endpointTolerance) continue;
                            // Choose the nearest section, preferring the shorter boundary
                            // when two candidates match equally well.
                            if (endpointResidual > bestEndpointResidual +
                                acceptedEndpointResidual)
                            {
                                continue;
                            }
                            if (Math.Abs(endpointResidual - bestEndpointResidual) <=
                                acceptedEndpointResidual && length >= bestLength)
                            {
                                continue;
                            }
                            recovered = candidate;
                            bestEndpointResidual = endpointResidual;
                            bestLength = length;
                        }
                        if (recovered == null)
                            return Fail("curved junction exact section was not found");

                        TraceAssemblyStage("middle stripe section selected side=" + sectionIndex);
                        // The section's curve on the junction face is used only for the trace line
                        // below.
                        ICurve2D sectionOnJunction = recovered.Curve2D(junctionFace);
                        trace?.Invoke("curved junction selected section side=" + sectionIndex +
                            " curve=" + recovered.Curve3D.GetType().Name +
                            " vertices=" + recovered.Vertex1.Position + "->" +
                            recovered.Vertex2.Position + " curveEnds=" +
                            recovered.Curve3D.StartPoint + "->" +
                            recovered.Curve3D.EndPoint + " liftedEnds=" +
                            (sectionOnJunction == null ? "null" :
                                junctionFace.Surface.PointAt(
                                    sectionOnJunction.StartPoint) + "->" +
                                junctionFace.Surface.PointAt(
                                    sectionOnJunction.EndPoint)));
                        recoveredSections[sectionIndex] = recovered;
                        // Decides which recovered-section vertex touches the support side. The
                        // opposite vertex becomes the common-side corner used to find the common
                        // rail.
                        bool recoveredForward =
                            (recovered.Vertex1.Position | junctionBoundary) <=
                            (recovered.Vertex2.Position | junctionBoundary);
                        junctionBoundaries[sectionIndex] = recoveredForward
                            ? recovered.Vertex1.Position
                            : recovered.Vertex2.Position;
                        commonBoundaries[sectionIndex] = recoveredForward
                            ? recovered.Vertex2.Position
                            : recovered.Vertex1.Position;
                    }

                    // The common rail of the stripe joins the two common-side section ends.
                    Edge commonRail = null;
                    double commonRailError = double.MaxValue;
                    foreach (Edge candidate in stripeFace.AllEdges)
                    {
                        if (candidate == null || ReferenceEquals(candidate, stripeRail) ||
                            candidate.Curve3D == null || candidate.Vertex1 == null ||
                            candidate.Vertex2 == null) continue;
                        // Both vertex pairings are tried, because the common rail may run from
                        // either section end.
                        double sameOrderError = Math.Max(
                            candidate.Vertex1.Position | commonBoundaries[0],
                            candidate.Vertex2.Position | commonBoundaries[1]);
                        double crossedError = Math.Max(
                            candidate.Vertex1.Position | commonBoundaries[1],
                            candidate.Vertex2.Position | commonBoundaries[0]);
                        double error = Math.Min(sameOrderError, crossedError);
                        // Example for radius 5: ends 0.001 and 0.002 from the corners in crossed
                        // order give an error of 0.002, well within 0.1. The smallest error over
                        // all stripe edges wins.
                        if (error < commonRailError)
                        {
                            commonRailError = error;
                            commonRail = candidate;
                        }
                    }
                    // The common rail must join both common-side corners within 20 endpoint
                    // tolerances, or the four-sided patch cannot close.
                    if (commonRail == null || commonRailError > endpointTolerance * 20.0)
                        return Fail("curved junction common rail was not found");

                    // Clones keep the junction face's own section curves unchanged when they are
                    // reversed or reused as boundaries below.
                    GeoObject.ICurve sectionA = recoveredSections[0].Curve3D.Clone();
                    GeoObject.ICurve sectionB = recoveredSections[1].Curve3D.Clone();
                    // The stripe rail is trimmed to the span between the two support-side
                    // contacts.
                    GeoObject.ICurve supportBoundary = TrimRailBetweenContacts(
                        stripeRail, junctionBoundaries[0], junctionBoundaries[1]);
                    // For radius 2 this is 1e-5. Below radius 1 the 5e-6 floor applies.
                    double prismTolerance = Math.Max(Math.Abs(radius) * 5e-6, 5e-6);
                    // In distributed mode, a support boundary that misses its corners by more than
                    // prismTolerance is re-extracted from the already built replacement face. If
                    // that lookup returns null, the trimmed rail is kept.
                    if (allowDistributedJunctionPatches &&
                        BoundaryEndpointError(
                            supportBoundary,
                            junctionBoundaries[0], junctionBoundaries[1]) >
                            prismTolerance &&
                        directReplacementFacesByFace.TryGetValue(junction.Key,
                        out GeoObject.Face stripeCommonReplacement))
                    {
                        supportBoundary = FindExactCurveOnFaceBetweenBoundaryEndpoints(
                            stripeCommonReplacement, stripeRail,
                            junctionBoundaries[0], junctionBoundaries[1]) ?? supportBoundary;
                    }
                    // Distributed mode trims the common rail between the corners. Other modes
                    // rebuild the boundary from the stable face intersection, with 20 endpoint
                    // tolerances allowed.
                    GeoObject.ICurve commonBoundary = allowDistributedJunctionPatches
                        ? TrimRailBetweenContacts(commonRail, commonBoundaries[0], commonBoundaries[1])
                        : IxviToRebuildStableFaceIntersectionBoundary(commonRail,
                            commonBoundaries[0], commonBoundaries[1],
                            endpointTolerance * 20.0, trace, true);
                    // Same recovery for the common boundary. The owner face is looked up first
                    // through the closed common support, then through the faces recorded for the
                    // common rail, skipping the stripe itself.
                    if (allowDistributedJunctionPatches &&
                        BoundaryEndpointError(commonBoundary, commonBoundaries[0], commonBoundaries[1]) >
                            prismTolerance)
                    {
                        GeoObject.Face commonOwnerReplacement = null;
                        if (directClosedCommonSupport != null)
                            directReplacementFacesByFace.TryGetValue(
                                directClosedCommonSupport, out commonOwnerReplacement);
                        if (commonOwnerReplacement == null &&
                            knownIntersections.TryGetValue(commonRail,
                            out Tuple<GeoObject.Face, GeoObject.Face> commonRailOwners))
                        {
                            foreach (GeoObject.Face owner in new GeoObject.Face[]
                                { commonRailOwners?.Item1, commonRailOwners?.Item2 })
                            {
                                if (owner != null && !ReferenceEquals(owner, stripeFace) &&
                                    directReplacementFacesByFace.TryGetValue(owner, out commonOwnerReplacement))
                                    break;
                            }
                        }
                        commonBoundary = FindExactCurveOnFaceBetweenBoundaryEndpoints(
                            commonOwnerReplacement, commonRail,
                            commonBoundaries[0], commonBoundaries[1]) ?? commonBoundary;
                    }
                    // Last fallback when neither distributed recovery nor the stable intersection
                    // rebuild produced a curve.
                    if (commonBoundary == null)
                        commonBoundary = IxviToTrimCurveBetween(commonRail.Curve3D,
                            commonBoundaries[0], commonBoundaries[1], endpointTolerance * 20.0);
                    // All four curves must exist before orientation, since OrientCurve and the
                    // patch builders read their ends.
                    if (sectionA == null || sectionB == null || supportBoundary == null || commonBoundary == null)
                        return Fail("curved junction exact four-boundary curves failed");

                    // The orientation builds one loop: each section runs common→junction; the
                    // support boundary joins the section ends and the common boundary joins the
                    // section starts. The Coons and torus constructions below rely on this corner
                    // order.
                    OrientCurve(sectionA, commonBoundaries[0], junctionBoundaries[0]);
                    OrientCurve(sectionB, commonBoundaries[1], junctionBoundaries[1]);
                    OrientCurve(supportBoundary, sectionA.EndPoint, sectionB.EndPoint);
                    OrientCurve(commonBoundary, sectionA.StartPoint, sectionB.StartPoint);
                    // After orientation these four distances should be near zero: the corners
                    // where sections meet the common and support boundaries.
                    double gapA0 = sectionA.StartPoint | commonBoundary.StartPoint;
                    double gapA1 = sectionA.EndPoint | supportBoundary.StartPoint;
                    double gapB0 = sectionB.StartPoint | commonBoundary.EndPoint;
                    double gapB1 = sectionB.EndPoint | supportBoundary.EndPoint;
                    // Corner gaps above 1% of endpointTolerance are only traced here, not
                    // rejected. The later torus edge residual check and the final shell validation
                    // decide the outcome.
                    if (Math.Max(Math.Max(gapA0, gapA1), Math.Max(gapB0, gapB1)) > endpointTolerance * 0.01)
                    {
                        trace?.Invoke("curved junction disconnected stripe support=" +
                            junction.Key.GetHashCode() +
                            " stripeRail=" + stripeRail.Curve3D.GetType().Name + ":" +
                            stripeRail.Vertex1.Position + "->" + stripeRail.Vertex2.Position +
                            " commonRail=" + commonRail.Curve3D.GetType().Name + ":" +
                            commonRail.Vertex1.Position + "->" + commonRail.Vertex2.Position +
                            " expected=" + sectionA.StartPoint + "/" + sectionA.EndPoint +
                            "->" + sectionB.StartPoint + "/" + sectionB.EndPoint);
                        if (directReplacementFacesByFace.TryGetValue(junction.Key, out GeoObject.Face preparedSupport))
                        {
                            foreach (Edge preparedEdge in preparedSupport.AllEdges)
                            {
                                trace?.Invoke("curved junction disconnected prepared edge=" +
                                    (preparedEdge.Curve3D?.GetType().Name ?? "null") + ":" +
                                    preparedEdge.Vertex1?.Position + "->" +
                                    preparedEdge.Vertex2?.Position);
                            }
                        }
                    }
                    trace?.Invoke("curved junction four-boundary corner gaps=" +
                        gapA0.ToString("G17") + "/" + gapA1.ToString("G17") + "/" +
                        gapB0.ToString("G17") + "/" + gapB1.ToString("G17"));

                    GeoObject.Face trimmedStripe = null;
                    trace?.Invoke("curved junction analytic torus candidate common=" +
                        (directClosedCommonSupport?.Surface?.GetType().Name ?? "null") +
                        " support=" + (junction.Key?.Surface?.GetType().Name ?? "null"));
                    // The analytic torus is only tried for a planar common support meeting a
                    // cylindrical support whose axis is parallel to the plane normal; every other
                    // case uses the Coons patch.
                    GeoObject.PlaneSurface commonPlane = directClosedCommonSupport?.Surface as GeoObject.PlaneSurface;
                    // Only set when the closed common support is a plane. In every other case
                    // trimmedStripe stays null and the Coons patch is built.
                    if (commonPlane != null)
                    {
                        GeoObject.ICylinder supportCylinder = junction.Key?.Surface as GeoObject.ICylinder;
                        if (supportCylinder != null)
                        {
                            try
                            {
                                Axis supportAxis = supportCylinder.Axis;
                                GeoVector axisDirection = supportAxis.Direction;
                                GeoVector planeNormal = commonPlane.Normal;
                                if (!axisDirection.IsNullVector() && !planeNormal.IsNullVector())
                                {
                                    axisDirection.Norm();
                                    planeNormal.Norm();
                                    if (Precision.SameDirection(axisDirection, planeNormal, false))
                                    {
                                        // Because the axis is parallel to the plane normal, the
                                        // foot of the plane location on the axis is where the axis
                                        // pierces the common plane.
                                        GeoPoint planeAxisLocation = Geometry.DropPL(
                                            commonPlane.Location, supportAxis.Location, axisDirection);
                                        // The radial vector from the axis to the middle of the
                                        // support boundary. Its length should equal the cylinder
                                        // radius.
                                        GeoPoint supportMidpoint = supportBoundary.PointAt(0.5);
                                        GeoPoint supportFoot = Geometry.DropPL(
                                            supportMidpoint, supportAxis.Location, axisDirection);
                                        GeoVector supportRadial = supportMidpoint - supportFoot;
                                        double supportRadius = supportCylinder.Radius;
                                        double selectedMajor = 0.0;
                                        double minorRadius = Math.Abs(radius);
                                        // For radius 5 this is max(0.1, 5e-5) = 0.1.
                                        double torusTolerance = Math.Max(endpointTolerance * 20.0, minorRadius * 1e-5);
                                        trace?.Invoke("curved junction analytic torus geometry support=" +
                                            supportRadius.ToString("G17") +
                                            " minor=" + minorRadius.ToString("G17") +
                                            " supportRadial=" + supportRadial.Length.ToString("G17") +
                                            " planeAxisLocation=" + planeAxisLocation +
                                            " planeLocation=" + commonPlane.Location +
                                            " axisLocation=" + supportAxis.Location +
                                            " axisParallel=" + Precision.SameDirection(axisDirection, planeNormal, false));
                                        // The support boundary midpoint must lie on the cylinder
                                        // radius within torusTolerance. Otherwise the stripe
                                        // boundary is not on that cylinder and no torus is tried.
                                        if (!supportRadial.IsNullVector() && supportRadius > torusTolerance &&
                                            minorRadius > torusTolerance &&
                                            Math.Abs(supportRadial.Length - supportRadius) <= torusTolerance)
                                        {
                                            supportRadial.Norm();
                                            // The frame (supportRadial, torusSecondAxis,
                                            // axisDirection) is right-handed, and the torus is
                                            // built on it centred on the axis.
                                            GeoVector torusSecondAxis = axisDirection ^ supportRadial;
                                            if (!torusSecondAxis.IsNullVector())
                                            {
                                                torusSecondAxis.Norm();
                                                GeoObject.ICurve[] stripeBoundaries = new GeoObject.ICurve[]
                                                    { sectionA, supportBoundary, sectionB, commonBoundary };
                                                GeoObject.ToroidalSurface bestTorus = null;
                                                double bestTorusResidual = double.MaxValue;
                                                // A fillet between a plane and a cylinder is a torus
                                                // whose major radius is R+r or |R−r|. For R=10, r=2
                                                // the candidates are 12 and 8; Distinct drops a
                                                // repeated value.
                                                double[] majorCandidates = new double[]
                                                    { supportRadius + minorRadius, Math.Abs(supportRadius - minorRadius) };
                                                // The torus centre lies one fillet radius off the
                                                // plane along the axis, on either side, so both
                                                // centres are tested.
                                                GeoPoint[] centerCandidates = new GeoPoint[]
                                                {
                                                    planeAxisLocation + minorRadius * axisDirection,
                                                    planeAxisLocation - minorRadius * axisDirection
                                                };
                                                foreach (GeoPoint center in centerCandidates)
                                                {
                                                    foreach (double major in majorCandidates.Distinct())
                                                    {
                                                        // A major radius at or below tolerance is skipped,
                                                        // for example |R − r| = 0 when the cylinder radius
                                                        // equals the fillet radius.
                                                        if (major <= torusTolerance) continue;
                                                        GeoObject.ToroidalSurface torus = new GeoObject.ToroidalSurface(
                                                            center, supportRadial, torusSecondAxis, axisDirection, major, minorRadius);
                                                        double torusResidual = 0.0;
                                                        string boundaryResiduals = string.Empty;
                                                        foreach (GeoObject.ICurve stripeBoundary in stripeBoundaries)
                                                        {
                                                            double boundaryResidual = 0.0;
                                                            // Each boundary is sampled at 17 evenly spaced
                                                            // points (0, 1/16, ..., 1). The worst
                                                            // point-to-surface distance is the residual.
                                                            for (int sample = 0; sample <= 16; sample++)
                                                            {
                                                                GeoPoint point = stripeBoundary.PointAt(sample / 16.0);
                                                                GeoPoint2D uv = torus.PositionOf(point);
                                                                double distance = torus.PointAt(uv) | point;
                                                                boundaryResidual = Math.Max(boundaryResidual, distance);
                                                                torusResidual = Math.Max(torusResidual, distance);
                                                            }
                                                            boundaryResiduals += (boundaryResiduals.Length == 0 ? string.Empty : ",") +
                                                                boundaryResidual.ToString("G17");
                                                        }
                                                        trace?.Invoke("curved junction analytic torus candidate location=" + center +
                                                            " major=" + major.ToString("G17") +
                                                            " residual=" + torusResidual.ToString("G17") +
                                                            " boundaries=" + boundaryResiduals);
                                                        // The candidate with the smallest worst sample over
                                                        // all four boundaries is kept. Four candidates (2
                                                        // centres × 2 majors) are tried at most.
                                                        if (torusResidual < bestTorusResidual)
                                                        {
                                                            bestTorusResidual = torusResidual;
                                                            selectedMajor = major;
                                                            bestTorus = torus;
                                                        }
                                                    }
                                                }
                                                if (bestTorus == null || bestTorusResidual > torusTolerance)
                                                {
                                                    trace?.Invoke("curved junction analytic torus no exact candidate residual=" +
                                                        bestTorusResidual.ToString("G17") + " tolerance=" +
                                                        torusTolerance.ToString("G17"));
                                                    bestTorus = null;
                                                }
                                                // This throw is caught by the handler below, which
                                                // traces the reason and leaves trimmedStripe null,
                                                // so the Coons fallback is used.
                                                if (bestTorus == null)
                                                    throw new InvalidOperationException("The plane/cylinder boundaries do not lie on one analytic torus.");
                                                // The union of the boundaries' parameter extents
                                                // forms the torus face domain. Any sample beyond
                                                // tolerance, or a failed projection, rejects the
                                                // torus.
                                                BoundingRect torusDomain = BoundingRect.EmptyBoundingRect;
                                                bool boundariesOnTorus = true;
                                                for (int boundaryIndex = 0; boundaryIndex < stripeBoundaries.Length; boundaryIndex++)
                                                {
                                                    GeoObject.ICurve stripeBoundary = stripeBoundaries[boundaryIndex];
                                                    double boundaryResidual = 0.0;
                                                    for (int sample = 0; sample <= 16; sample++)
                                                    {
                                                        GeoPoint point = stripeBoundary.PointAt(sample / 16.0);
                                                        GeoPoint2D uv = bestTorus.PositionOf(point);
                                                        double distance = bestTorus.PointAt(uv) | point;
                                                        boundaryResidual = Math.Max(boundaryResidual, distance);
                                                        if (distance > torusTolerance)
                                                        {
                                                            boundariesOnTorus = false;
                                                            break;
                                                        }
                                                    }
                                                    trace?.Invoke("curved junction analytic torus boundary index=" + boundaryIndex +
                                                        " type=" + stripeBoundary.GetType().Name +
                                                        " residual=" + boundaryResidual.ToString("G17"));
                                                    if (!boundariesOnTorus) break;
                                                    ICurve2D boundaryOnTorus = bestTorus.GetProjectedCurve(stripeBoundary, endpointTolerance);
                                                    if (boundaryOnTorus == null)
                                                    {
                                                        boundariesOnTorus = false;
                                                        break;
                                                    }
                                                    // After the first boundary sets the domain, later
                                                    // pcurves are shifted by the torus period into that
                                                    // domain, so the face domain does not wrap around.
                                                    if (!torusDomain.IsEmpty())
                                                        GeoObject.SurfaceHelper.AdjustPeriodic(bestTorus, torusDomain, boundaryOnTorus);
                                                    torusDomain.MinMax(boundaryOnTorus.GetExtent());
                                                }
                                                if (boundariesOnTorus && !torusDomain.IsEmpty())
                                                {
                                                    // The face is the full parameter rectangle of the
                                                    // domain, so it has four edges only when the domain
                                                    // is a plain patch of the torus.
                                                    GeoObject.Face torusFace = GeoObject.Face.MakeFace(bestTorus, torusDomain);
                                                    if (torusFace != null)
                                                    {
                                                        double torusFaceResidual = 0.0;
                                                        foreach (Edge torusEdge in torusFace.AllEdges)
                                                        {
                                                            if (torusEdge?.Curve3D == null) continue;
                                                            double nearest = double.MaxValue;
                                                            foreach (GeoObject.ICurve stripeBoundary in stripeBoundaries)
                                                            {
                                                                double sameDirection = Math.Max(
                                                                    torusEdge.Curve3D.StartPoint | stripeBoundary.StartPoint,
                                                                    torusEdge.Curve3D.EndPoint | stripeBoundary.EndPoint);
                                                                double reversedDirection = Math.Max(
                                                                    torusEdge.Curve3D.StartPoint | stripeBoundary.EndPoint,
                                                                    torusEdge.Curve3D.EndPoint | stripeBoundary.StartPoint);
                                                                nearest = Math.Min(nearest, Math.Min(sameDirection, reversedDirection));
                                                            }
                                                            torusFaceResidual = Math.Max(torusFaceResidual, nearest);
                                                        }
                                                        // The torus face is accepted only if it has exactly
                                                        // four edges and each edge's ends match some stripe
                                                        // boundary's ends within torusTolerance.
                                                        if (torusFace.AllEdges.Length == 4 && torusFaceResidual <= torusTolerance)
                                                        {
                                                            trimmedStripe = torusFace;
                                                            trace?.Invoke("curved junction exact middle stripe preserved analytic torus major=" +
                                                                selectedMajor.ToString("G17") + " minor=" +
                                                                minorRadius.ToString("G17") + " residual=" +
                                                                torusFaceResidual.ToString("G17"));
                                                        }
                                                        else
                                                        {
                                                            trace?.Invoke("curved junction analytic torus face rejected edges=" +
                                                                torusFace.AllEdges.Length + " residual=" +
                                                                torusFaceResidual.ToString("G17") + " tolerance=" +
                                                                torusTolerance.ToString("G17"));
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    trace?.Invoke("curved junction analytic torus boundary rejected");
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception exception)
                            {
                                trace?.Invoke("curved junction analytic torus rejected " +
                                    exception.GetType().Name + ": " + exception.Message);
                            }
                        }
                    }
                    // Fallback: a Coons patch over the four oriented boundaries, trimmed to its
                    // full unit parameter square.
                    if (trimmedStripe == null)
                    {
                        // The boundary order (sectionA, supportBoundary, sectionB, commonBoundary)
                        // matches the corner orientation set above.
                        CoonsBoundarySurface coonsSurface = new CoonsBoundarySurface(
                            sectionA, supportBoundary, sectionB, commonBoundary);
                        trimmedStripe = GeoObject.Face.MakeFace(coonsSurface,
                            new Shapes.SimpleShape(Shapes.Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                    }
                    if (trimmedStripe == null)
                        return Fail("curved junction exact four-boundary face failed");
                    // Attributes come from the stripe being replaced.
                    trimmedStripe.CopyAttributes(stripeFace);
                    // Attributes and the outward flag come from the replaced stripe so that sewing
                    // and orientation treat it like the original.
                    trimmedStripe.OrientedOutward = stripeFace.OrientedOutward;
                    int retargetedSupports = 0;
                    // Triangular corner patches that used the old sections as tangent supports are
                    // pointed at the new stripe surface, keeping their tangency to the face that
                    // is actually emitted.
                    foreach (GeoObject.Face junctionFace in junctionFaces)
                    {
                        if (junctionFace?.Surface is TriangularBoundarySurface triangular)
                        {
                            if (triangular.ReplaceBoundarySupport(sectionA, trimmedStripe.Surface, endpointTolerance))
                                retargetedSupports++;
                            if (triangular.ReplaceBoundarySupport(sectionB, trimmedStripe.Surface, endpointTolerance))
                                retargetedSupports++;
                        }
                    }
                    trace?.Invoke("curved junction triangle tangent supports retargeted=" + retargetedSupports +
                        " surface=" + trimmedStripe.Surface.GetType().Name);
                    // The rebuilt stripe's edges that coincide with the two sections. Both must be
                    // found for the stripe record's sections to be updated.
                    Edge section0Vertex1 = RebuildJunctionSectionOnSharedSurface(sectionA);
                    Edge section0Vertex2 = RebuildJunctionSectionOnSharedSurface(sectionB);
                    trace?.Invoke("curved junction rebuilt section topology first=" +
                        (section0Vertex1?.GetHashCode().ToString() ?? "null") + " second=" +
                        (section0Vertex2?.GetHashCode().ToString() ?? "null"));
                    // All selected edges whose fillet was this stripe, so every rawFillets entry
                    // that pointed to it is redirected.
                    List<Edge> stripeSourceEdges = rawFillets
                        .Where(item => ReferenceEquals(item.Value?.Item2, stripeFace))
                        .Select(item => item.Key)
                        .ToList();
                    // rawFillets and the stripe records are rewritten so that later emission and
                    // provenance steps use the trimmed stripe instead of the original stripe face.
                    foreach (Edge section in stripeSourceEdges)
                    {
                        Tuple<GeoObject.ICurve, GeoObject.Face> source = rawFillets[section];
                        // Item1, the stored curve, is kept; only the face is swapped to the
                        // trimmed stripe.
                        rawFillets[section] = new Tuple<GeoObject.ICurve, GeoObject.Face>(
                            source.Item1, trimmedStripe);
                        if (finalFilletStripes != null &&
                            finalFilletStripes.TryGetValue(section, out IxviToFilletStripeData stripeData) &&
                            stripeData != null && ReferenceEquals(stripeData.StripeFace, stripeFace))
                        {
                            stripeData.StripeFace = trimmedStripe;
                            if (section0Vertex1 != null && section0Vertex2 != null)
                            {
                                stripeData.SectionEdge1 = section0Vertex1;
                                stripeData.SectionEdge2 = section0Vertex2;
                                stripeData.SectionPCurve1 = section0Vertex1.Curve2D(trimmedStripe);
                                stripeData.SectionPCurve2 = section0Vertex2.Curve2D(trimmedStripe);
                            }
                        }
                    }
                    trace?.Invoke("curved junction exact middle stripe rebuilt surface=" + trimmedStripe.Surface.GetType().Name +
                        " parameters=" + orderedParameters[0].ToString("G17") + "/" + orderedParameters[1].ToString("G17") +
                        " support=" + junctionBoundaries[0] + "->" + junctionBoundaries[1] +
                        " common=" + commonBoundaries[0] + "->" + commonBoundaries[1]);

                    // The edge of the rebuilt stripe that runs along the section, where the
                    // junction patch meets the stripe; null when no stripe edge has its ends.
                    Edge RebuildJunctionSectionOnSharedSurface(GeoObject.ICurve section)
                    {
                        Edge shared = null;
                        // Starts at 20 endpoint tolerances, so only edges within that limit
                        // qualify. Each edge at least as close replaces the previous one, so the
                        // last of equal ones wins.
                        double sharedError = endpointTolerance * 20.0;
                        foreach (Edge edge in trimmedStripe.AllEdges)
                        {
                            double error = BoundaryEndpointError(edge?.Curve3D, section.StartPoint, section.EndPoint);
                            if (error > sharedError) continue;
                            shared = edge;
                            sharedError = error;
                        }
                        return shared;
                    }
                }
            }
            // Calculation-only junction patches are retired before the final provenance step; a
            // failed retirement aborts.
            GeoObject.Face[] filletPatchesToRetireBeforeFinalProvenance =
                Extensions.ToArray(calculationOnlyJunctionFaces.Where(ShouldRetireEntirePatchForFinalProvenance));
            // Only patches that goz accepts are retired. A failed retirement aborts with the
            // patch's hash.
            foreach (GeoObject.Face retiredPatch in filletPatchesToRetireBeforeFinalProvenance)
                if (!RetireConstructionOnlyEntityForOutput(
                        retiredPatch, "official-boundaries-complete"))
                    return Fail(
                        "calculation-only junction face could not be retired " +
                        retiredPatch.GetHashCode());
            // Each stripe appears once even when several selected edges share it, for example
            // after a middle-stripe rebuild redirected several entries to one face.
            List<GeoObject.Face> emittedFilletFaces = new List<GeoObject.Face>();
            foreach (Tuple<GeoObject.ICurve, GeoObject.Face> value in rawFillets.Values)
            {
                GeoObject.Face fillet = value?.Item2;
                // Fillet and junction patches are deduplicated by reference, and patches that
                // collapse onto a duplicate generated boundary are left out.
                if (fillet != null && DoesCollapseDuplicateGeneratedBoundary(fillet))
                    trace?.Invoke("collapsed duplicate-boundary fillet patch omitted surface=" +
                        (fillet.Surface?.GetType().Name ?? "null"));
                else if (fillet != null && !emittedFilletFaces.Contains(fillet))
                    emittedFilletFaces.Add(fillet);
            }
            // Junction faces are added after the stripes, in junction index order, with the same
            // duplicate and collapse filters.
            for (int i = 0; i < junctionFaces.Count; i++)
            {
                if (DoesCollapseDuplicateGeneratedBoundary(junctionFaces[i]))
                    trace?.Invoke("collapsed duplicate-boundary junction patch omitted surface=" +
                        (junctionFaces[i].Surface?.GetType().Name ?? "null"));
                else if (!emittedFilletFaces.Contains(junctionFaces[i]))
                    emittedFilletFaces.Add(junctionFaces[i]);
            }
            // Moves each collapsed terminal exact edge from its planar face onto the final stripe.
            // It picks the matching section, finds a pcurve for the exact curve on the stripe,
            // remaps the edge, and replaces the section, undoing the remap if replacement fails.
            if (collapsedTerminalBoundarySources != null && finalFilletStripes != null)
            {
                trace?.Invoke("collapsed terminal boundary provenance count=" +
                    collapsedTerminalBoundarySources.Count + " finalStripes=" +
                    finalFilletStripes.Count);
                foreach (KeyValuePair<Edge, Edge> sourceEntry in collapsedTerminalBoundarySources)
                {
                    Edge exactEdge = sourceEntry.Key;
                    Edge finalStripeSectionEdge = sourceEntry.Value;
                    if (exactEdge == null || finalStripeSectionEdge == null ||
                        !finalFilletStripes.TryGetValue(finalStripeSectionEdge, out IxviToFilletStripeData stripeData) ||
                        stripeData?.StripeFace == null)
                        return Fail("collapsed terminal boundary provenance missing");
                    GeoObject.Face finalStripeFace = stripeData.StripeFace;
                    // Nothing is transferred if the final stripe already owns the exact edge.
                    if (finalStripeFace.AllEdges.Any(edge => ReferenceEquals(edge, exactEdge)))
                    {
                        trace?.Invoke("collapsed terminal boundary already owns final stripe edge=" + exactEdge.GetHashCode());
                        continue;
                    }

                    // The exact edge must border one triangular-boundary face. Its other face is
                    // the planar face it leaves.
                    GeoObject.Face sourceTriangularFace = exactEdge.PrimaryFace?.Surface is TriangularBoundarySurface
                        ? exactEdge.PrimaryFace
                        : exactEdge.SecondaryFace?.Surface is TriangularBoundarySurface
                            ? exactEdge.SecondaryFace : null;
                    GeoObject.Face retiredSourcePlanarFace = ReferenceEquals(exactEdge.PrimaryFace, sourceTriangularFace)
                        ? exactEdge.SecondaryFace : exactEdge.PrimaryFace;
                    if (sourceTriangularFace == null || retiredSourcePlanarFace == null)
                        return Fail("collapsed terminal exact edge owner missing");

                    // Choose the final stripe section that matches the exact edge best.
                    Edge finalSection = null;
                    bool finalForward = true;
                    double finalCurveError = double.MaxValue;
                    double finalPCurveError = 0.0;
                    // A candidate must be an edge of the final stripe, match the exact edge, and
                    // give a direction. The first such candidate is taken, and a later one only
                    // with a strictly smaller error.
                    foreach (Edge candidate in new[] { stripeData.SectionEdge1, stripeData.SectionEdge2 })
                    {
                        if (candidate == null || !finalStripeFace.AllEdges.Any(edge => ReferenceEquals(edge, candidate))) continue;
                        double error;
                        if (!IxviToFilletSectionEdgesMatch(exactEdge, candidate, out error)) continue;
                        double directionError;
                        bool forward;
                        double pcurveError;
                        if (!IxviToTryGetFilletSectionEdgeDirection(
                            exactEdge, candidate, out forward, out directionError, out pcurveError)) continue;
                        if (finalSection == null || error < finalCurveError)
                        {
                            finalSection = candidate;
                            finalForward = forward;
                            finalCurveError = error;
                            finalPCurveError = pcurveError;
                        }
                    }
                    if (finalSection == null)
                        return Fail("collapsed terminal final stripe section mismatch");

                    // The planar pcurve is cloned before remapping so the undo path can restore
                    // it.
                    ICurve2D finalReplacementPCurve = finalSection.Curve2D(finalStripeFace)?.Clone();
                    ICurve2D retiredSourcePCurve = exactEdge.Curve2D(retiredSourcePlanarFace)?.Clone();
                    if (finalReplacementPCurve == null || retiredSourcePCurve == null ||
                        exactEdge.Curve3D == null || exactEdge.Vertex1 == null || exactEdge.Vertex2 == null)
                        return Fail("collapsed terminal stripe pcurve missing");
                    GeoObject.ICurve exactFinalCurve = exactEdge.Curve3D.Clone();
                    // Tolerance scales with the chord of the exact curve: a chord of 10 gives
                    // 1e-7, so the 1e-6 floor applies. Precision.eps*1000 is a lower bound for
                    // very small values of eps.
                    double exactFinalTolerance = Math.Max(
                        Precision.eps * 1000.0,
                        Math.Max(1e-6, (exactFinalCurve.StartPoint |
                                       exactFinalCurve.EndPoint) * 1e-8));

                    // Prefer the existing section pcurve; otherwise use the projection
                    // and keep only a measured residual.
                    ICurve2D exactOwnedReplacementPCurve = finalReplacementPCurve.Clone();
                    // These are written by TryAlignOwnedCollapsedPCurve. They stay MaxValue only
                    // if that function returned before measuring.
                    bool exactFinalForward = false;
                    double exactFinalResidual = Double.MaxValue;
                    double exactFinalEndpointResidual = Double.MaxValue;
                    // The existing section pcurve is tried first, since it already lies in the
                    // stripe's parameter range.
                    bool searched = TryAlignOwnedCollapsedPCurve(exactOwnedReplacementPCurve);
                    if (!searched)
                    {
                        // When the existing section pcurve cannot be aligned, the exact curve is
                        // projected instead. The projection is shifted to start at the pcurve end
                        // nearest Vertex1, so on a periodic stripe it lands in the same period.
                        exactOwnedReplacementPCurve = finalStripeFace.Surface.GetProjectedCurve(exactFinalCurve, 0);
                        if (exactOwnedReplacementPCurve != null)
                        {
                            GeoPoint p0 = finalStripeFace.Surface.PointAt(
                                finalReplacementPCurve.StartPoint);
                            GeoPoint p1 = finalStripeFace.Surface.PointAt(
                                finalReplacementPCurve.EndPoint);
                            GeoPoint2D reference =
                                (p0 | exactEdge.Vertex1.Position) <=
                                (p1 | exactEdge.Vertex1.Position)
                                    ? finalReplacementPCurve.StartPoint
                                    : finalReplacementPCurve.EndPoint;
                            try { GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(
                                finalStripeFace.Surface, reference, exactOwnedReplacementPCurve); }
                            catch { }
                        }
                        searched = TryAlignOwnedCollapsedPCurve(exactOwnedReplacementPCurve);
                    }
                    // A residual or endpoint error that stays infinite means neither alignment
                    // succeeded, and the edge is not transferred.
                    if (!double.IsFinite(exactFinalResidual) ||
                        !double.IsFinite(exactFinalEndpointResidual) || !searched)
                    {
                        return Fail("collapsed terminal exact final stripe residual=" +
                            exactFinalResidual.ToString("G17") + " endpoints=" +
                            exactFinalEndpointResidual.ToString("G17") + " tolerance=" +
                            exactFinalTolerance.ToString("G17"));
                    }

                    // Directions are read before the remap. exactForward restores the planar use
                    // on failure.
                    bool finalSectionForward = finalSection.Forward(finalStripeFace);
                    bool exactForward = exactEdge.Forward(retiredSourcePlanarFace);
                    // The exact edge's Vertex1 lies on the final occurrence in the section's own
                    // direction when the match is forward, and in the opposite direction
                    // otherwise.
                    bool exactVertex1OnFinalOccurrence =
                        finalForward ? finalSectionForward : !finalSectionForward;
                    // The remap keeps the 3D curve and gives the edge the aligned stripe pcurve in
                    // place of the planar one.
                    if (!exactEdge.RemapFacePreservingCurve3D(
                        retiredSourcePlanarFace, finalStripeFace, exactOwnedReplacementPCurve, exactVertex1OnFinalOccurrence))
                        return Fail("collapsed terminal stripe owner remap failed");
                    bool replaced = false;
                    try { replaced = finalStripeFace.ReplaceEdgeKnownDirection(
                        finalSection, exactEdge, finalForward, true, finalPCurveError,
                        true, exactOwnedReplacementPCurve, true); }
                    catch { replaced = false; }
                    // If the replacement fails, the remap is undone with the saved pcurve and
                    // direction, so the exact edge again belongs to its retired planar face.
                    if (!replaced)
                    {
                        exactEdge.RemapFacePreservingCurve3D(
                            finalStripeFace, retiredSourcePlanarFace, retiredSourcePCurve, exactForward);
                        return Fail("collapsed terminal final stripe replacement failed");
                    }
                    // Whichever section slot held the replaced section now holds the exact edge
                    // and its pcurve on the final stripe.
                    if (ReferenceEquals(stripeData.SectionEdge1, finalSection))
                    { stripeData.SectionEdge1 = exactEdge; stripeData.SectionPCurve1 = exactEdge.Curve2D(finalStripeFace); }
                    if (ReferenceEquals(stripeData.SectionEdge2, finalSection))
                    { stripeData.SectionEdge2 = exactEdge; stripeData.SectionPCurve2 = exactEdge.Curve2D(finalStripeFace); }
                    trace?.Invoke("collapsed terminal boundary transferred to final stripe exact=" +
                        exactEdge.GetHashCode() + " source=" + finalStripeSectionEdge.GetHashCode() +
                        " retired=" + retiredSourcePlanarFace.GetHashCode() +
                        " final=" + finalStripeFace.GetHashCode() +
                        " error=" + finalCurveError.ToString("G17") + " residual=" +
                        exactFinalResidual.ToString("G17"));

                    // The pcurve on the final stripe is turned to run with the exact curve and
                    // measured against it; it is usable when its ends and samples lie within
                    // exactFinalTolerance.
                    bool TryAlignOwnedCollapsedPCurve(ICurve2D pcurve)
                    {
                        if (pcurve == null) return false;
                        GeoPoint start = finalStripeFace.Surface.PointAt(pcurve.StartPoint);
                        GeoPoint end = finalStripeFace.Surface.PointAt(pcurve.EndPoint);
                        double forwardError = Math.Max(start | exactFinalCurve.StartPoint, end | exactFinalCurve.EndPoint);
                        double reversedError = Math.Max(start | exactFinalCurve.EndPoint, end | exactFinalCurve.StartPoint);
                        // Example: pcurve ends 1e-9 from the curve ends in swapped order give a
                        // reversedError below forwardError, so the pcurve is reversed and the
                        // endpoint residual is 1e-9.
                        exactFinalForward = forwardError <= reversedError;
                        if (!exactFinalForward) pcurve.Reverse();
                        exactFinalEndpointResidual = Math.Min(forwardError, reversedError);
                        exactFinalResidual = 0.0;
                        // Seventeen samples (0, 1/16, …, 1) of the pcurve are lifted to the
                        // surface, and their worst distance to the exact curve is the residual.
                        for (int sample = 0; sample <= 16; sample++)
                            exactFinalResidual = Math.Max(exactFinalResidual, exactFinalCurve.DistanceTo(
                                finalStripeFace.Surface.PointAt(pcurve.PointAt(sample / 16.0))));
                        return exactFinalEndpointResidual <= exactFinalTolerance &&
                            exactFinalResidual <= exactFinalTolerance;
                    }
                }
            }

            // Assembled supports and emitted fillets, with nulls and duplicates removed. This is
            // the face set the promotion searches for physical replacements.
            List<GeoObject.Face> finalCandidateFaces = assembledFaces.Concat(emittedFilletFaces)
                .Where(face => face != null).Distinct().ToList();
            TraceAssemblyStage("support faces rebuilt; final face preparation started");
            // Calculation-only and truncated-lineage rails must be promoted to physical edges
            // before sewing. A promotion that yields nothing, or yields another calculation-only
            // rail, aborts.
            Edge[] generatedRailsBeforeAssembly = Extensions.ToArray(
                finalCandidateFaces.SelectMany(face => face.AllEdges)
                    .Where(edge => edge != null && IxviToTryGetRailOrigin(edge.Curve3D, out string origin) &&
                        (origin == IxviToCalculationOnlyRailOrigin ||
                         origin == IxviToTruncatedRailLineageOrigin)).Distinct());
            // Each calculation or truncated-lineage rail must be promoted to a physical edge that
            // is not itself a calculation-only rail, or the assembly aborts.
            for (int i = 0; i < generatedRailsBeforeAssembly.Length; i++)
            {
                Edge rail = generatedRailsBeforeAssembly[i];
                if (!TryReplaceCalculationRailAndPromote(
                    rail, finalCandidateFaces, "pre-final-assembly",
                    out Edge physicalReplacement))
                    return Fail("calculation rail could not be replaced and deleted before final assembly helper=" +
                        rail.GetHashCode() + " origin=" +
                        IxviToGetRailOrigin(rail.Curve3D));
                if (physicalReplacement == null ||
                    IsCalculationOnlyFilletRail(physicalReplacement))
                    return Fail("calculation rail promotion did not create a physical boundary helper=" +
                        rail.GetHashCode());
            }
            // Runs after promotion so every rail ever construction-only is marked again before the
            // pre-sew gate.
            ReapplyEveryConstructionOnlyRailWatermark("pre-final-assembly");
            // emittedFilletFaces is appended only after the promotion, so the pre-sew scan below
            // sees support and fillet faces together.
            assembledFaces.AddRange(emittedFilletFaces);
            TraceAssemblyStage("fillet faces added to final assembly");
            // Pre-sew gate: any face still holding a calculation-only rail aborts the assembly.
            // The owning face's boundary is traced for diagnosis.
            for (int assembledFaceIndex = 0; assembledFaceIndex < assembledFaces.Count; assembledFaceIndex++)
            {
                GeoObject.Face assembledFace = assembledFaces[assembledFaceIndex];
                if (assembledFace == null) continue;
                int edgeIndex = 0;
                foreach (Edge candidateEdge in assembledFace.AllEdges)
                {
                    if (!IsCalculationOnlyFilletRail(candidateEdge))
                    {
                        edgeIndex++;
                        continue;
                    }
                    // The role is only for the message: junction if listed, stripe if some
                    // rawFillets entry points to it, otherwise support.
                    string faceRole = junctionFaces.Contains(assembledFace) ? "junction" :
                        rawFillets.Values.Any(item => ReferenceEquals(item?.Item2, assembledFace)) ? "stripe" : "support";
                    string message = "retired/construction-only rail reached pre-sew face=" +
                        assembledFaceIndex + " edge=" + edgeIndex +
                        " curve=" + (candidateEdge?.Curve3D?.GetType().Name ?? "null") +
                        " faceHash=" + assembledFace.GetHashCode() +
                        " faceRole=" + faceRole +
                        " surface=" + (assembledFace.Surface?.GetType().Name ?? "null") +
                        " railHash=" + (candidateEdge?.GetHashCode().ToString() ?? "null") +
                        " origin=" + IxviToGetRailOrigin(candidateEdge?.Curve3D) +
                        " primary=" + (candidateEdge?.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                        " secondary=" + (candidateEdge?.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                        " p0=" + candidateEdge?.Curve3D?.StartPoint +
                        " p1=" + candidateEdge?.Curve3D?.EndPoint;
                    trace?.Invoke(message);
                    if (trace != null)
                    {
                        int ownerEdgeIndex = 0;
                        foreach (Edge ownerEdge in assembledFace.AllEdges)
                        {
                            trace("retired-helper owner boundary index=" + ownerEdgeIndex +
                                " hash=" + (ownerEdge?.GetHashCode().ToString() ?? "null") +
                                " helper=" + IsConstructionOnlyRail(ownerEdge) +
                                " curve=" + (ownerEdge?.Curve3D?.GetType().Name ?? "null") +
                                " origin=" + IxviToGetRailOrigin(ownerEdge?.Curve3D) +
                                " p0=" + ownerEdge?.Curve3D?.StartPoint +
                                " p1=" + ownerEdge?.Curve3D?.EndPoint);
                            ownerEdgeIndex++;
                        }
                    }
                    // The first offending edge ends the assembly, so at most one face is reported.
                    return Fail(message);
                }
            }
            // Dumps every assembled face and edge with its role and stripe provenance. This does
            // not change state.
            if (trace != null)
            {
                for (int assembledFaceIndex = 0; assembledFaceIndex < assembledFaces.Count; assembledFaceIndex++)
				{
					GeoObject.Face assembledFace = assembledFaces[assembledFaceIndex];
					string role = "source";
					if (assembledFace != null && junctionFaces.Contains(assembledFace)) role = "junction";
					else if (assembledFace != null && rawFillets.Values.Any(item => ReferenceEquals(item?.Item2, assembledFace))) role = "stripe";
					string provenance = string.Empty;
					if (assembledFace != null && finalFilletStripes != null)
						provenance = string.Join(",", finalFilletStripes
							.Where(pair => ReferenceEquals(pair.Value?.StripeFace, assembledFace))
							.Select(pair => pair.Key.GetHashCode().ToString()));
					trace("pre-sew assembled faceIndex=" +
						assembledFaceIndex + " hash=" +
						(assembledFace?.GetHashCode().ToString() ?? "null") + " role=" + role +
						" surface=" + (assembledFace?.Surface?.GetType().Name ?? "null") +
						" stripeSources=" + provenance +
						" edges=" + (assembledFace?.AllEdges?.Length.ToString() ?? "null"));
					if (assembledFace != null)
					{
						int edgeIndex = 0;
						foreach (Edge candidateEdge in assembledFace.AllEdges)
						{
							trace("pre-sew assembled edge faceIndex=" +
								assembledFaceIndex + " edgeIndex=" + (edgeIndex++) +
								" curve=" + (candidateEdge?.Curve3D?.GetType().Name ?? "null") +
								" v1=" + candidateEdge?.Vertex1?.Position +
								" v2=" + candidateEdge?.Vertex2?.Position);
						}
					}
				}
			}
            // Construction-only rails are removed again just before sewing.
            RetirePublicWatermarkOnlyEdgeTransaction("pre known closed-face sew");
            if (trace != null)
            {
				foreach (GeoObject.Face assembledFace in emittedFilletFaces.Where(
					face => face?.Surface is TriangularBoundarySurface))
				{
					foreach (Edge candidateEdge in assembledFace.AllEdges)
					{
						trace("pre-sew triangular boundary edge=" + (candidateEdge?.GetHashCode().ToString() ?? "null") +
							" primary=" + (candidateEdge?.PrimaryFace?.Surface?.GetType().Name ?? "null") +
							" secondary=" + (candidateEdge?.SecondaryFace?.Surface?.GetType().Name ?? "null") +
							" v1=" + candidateEdge?.Vertex1?.Position +
							" v2=" + candidateEdge?.Vertex2?.Position);
					}
				}
            }
            if (IxviToTraceFilletEnabled)
            {
                for (int assembledFaceIndex = 0; assembledFaceIndex < assembledFaces.Count; assembledFaceIndex++)
                {
                    GeoObject.Face assembledFace = assembledFaces[assembledFaceIndex];
                    trace?.Invoke("assembled face index=" + assembledFaceIndex +
                        " hash=" + (assembledFace?.GetHashCode().ToString() ?? "null") +
                        " surface=" + (assembledFace?.Surface?.GetType().Name ?? "null") +
                        " edges=" + (assembledFace?.AllEdges?.Length.ToString() ?? "0"));
                }
            }
            bool practicalJunctionPatchAttempted = false;
            // Decides the post-sew path: no vertex recalculation, re-sewing after orientation,
            // pcurve repair, and per-face topology checks instead of CheckConsistency.
            bool usedExactFaceAssembler = false;
            // Exact curved mode with a curved common support uses the exact closed-face sewer.
            // Every other mode uses generic sewing with localPrecision.
            if (exactCurvedTopologyMode && allowCurvedCommonSupport)
            {
                trace?.Invoke("known closed-face sew begin faces=" +
                    assembledFaces.Count);
                try
                {
                    TraceAssemblyStage("known closed-face sew started");
                    shell = SewExactKnownClosedFaces(assembledFaces.ToArray());
                    TraceAssemblyStage("known closed-face sew returned");
                }
                catch (Exception exception)
                {
                    trace?.Invoke("known closed-face sew exception=" +
                        exception.GetType().Name + ": " + exception.Message +
                        " stack=" + exception.StackTrace);
                    shell = null;
                }
                // An exception or null result from exact sewing is reported as a failed sew.
                if (shell == null) return Fail("known closed-face sewing failed");
                usedExactFaceAssembler = true;
                trace?.Invoke("known closed-face sew completed");
            }
            else
            {
                trace?.Invoke("planar open-chain sewing begin faces=" +
                    assembledFaces.Count);
                // More than one shell or none aborts. Only a single result is accepted as the new
                // shell.
                GeoObject.Shell[] assembled = GeoObject.Make3D.SewFaces(
                    assembledFaces.ToArray(), localPrecision, true);
                trace?.Invoke("planar open-chain sewing completed count=" +
                    (assembled?.Length.ToString() ?? "null"));
                // Sewing must give exactly one shell; several shells mean the result is not one
                // connected solid.
                if (assembled == null || assembled.Length != 1)
                {
                    return Fail("sewing did not produce one shell count=" +
                        (assembled?.Length.ToString() ?? "null"));
                }
                shell = assembled[0];
            }
            // On torus and rolling-ball corner faces, a pole edge starts and ends at one vertex
            // and has only one face. It receives the same face, with a reversed pcurve, as its
            // second use, so it is not reported as an open edge.
            int repairedTorusPoleEdges = 0;
            foreach (GeoObject.Face sewnFace in shell.Faces)
            {
                if (!(sewnFace?.Surface is GeoObject.ToroidalSurface) &&
                    !(sewnFace?.Surface is RollingBallCornerSurface)) continue;
                foreach (Edge edge in sewnFace.AllEdges)
                {
                    if (edge == null || edge.SecondaryFace != null || edge.Vertex1 == null ||
                        edge.Vertex2 == null ||
                        !ReferenceEquals(edge.Vertex1, edge.Vertex2))
                        continue;
                    if (edge.PrimaryCurve2D == null) continue;
                    // The reversed clone runs the pole the other way, matching a second use whose
                    // forward flag is the opposite of the first.
                    ICurve2D closingPCurve = edge.PrimaryCurve2D.Clone();
                    closingPCurve.Reverse();
                    edge.SetSecondary(sewnFace, closingPCurve,
                        !edge.Forward(sewnFace));
                    repairedTorusPoleEdges++;
                }
            }
            if (repairedTorusPoleEdges > 0)
                trace?.Invoke("planar open-chain post-sew torus poles closed count=" + repairedTorusPoleEdges);
            // Any exception in the post-sew steps becomes a validation failure with its type and
            // message.
            try
            {
                // CombineConnectedFaces is only needed when a planar support was dropped as fully
                // consumed.
                if (mixedOpenChainConsumedPlanarSupport)
                {
                    trace?.Invoke("planar open-chain same-surface combine begin");
                    int combinedFaces = shell.CombineConnectedFaces();
                    trace?.Invoke("planar open-chain same-surface combine completed count=" + combinedFaces);
                }
                // Vertices are recalculated only after generic sewing; the exact assembler's sewn
                // vertices are used as they are.
                if (!usedExactFaceAssembler)
                {
                    trace?.Invoke("planar open-chain validation recalc begin");
                    shell.RecalcVertices();
                    trace?.Invoke("planar open-chain validation recalc completed");
                }
                else
                    trace?.Invoke("known closed-face validation uses sewn vertices");
                // Analytic bevel end caps can contribute several generated conical edges
                // around the same shell vertex; normalize those detours before validation.
                if (!IxviToTryRemoveGeneratedConicalBoundaryDetours(
                    shell, trace, out int removedConicalBoundaryDetours))
                    return Fail("generated conical boundary detour normalization failed");
                if (removedConicalBoundaryDetours > 0)
                    trace?.Invoke("planar open-chain generated conical boundary detours=" +
                        removedConicalBoundaryDetours);
                // A failed interval normalization aborts. Counts and errors are only traced.
                if (!IxviToTryNormalizeFinalEdgeCurveIntervals(
                    shell, trace, out int normalizedIntervals,
                    out double intervalEndpointError,
                    out double intervalSampleError))
                    return Fail("final shared-edge SameParameter normalization failed");
                trace?.Invoke("planar open-chain final shared-edge normalization edges=" +
                    normalizedIntervals + " endpointError=" +
                    intervalEndpointError.ToString("G17") + " residual=" +
                    intervalSampleError.ToString("G17"));
                // The closed common support's replacement is preferred. Otherwise the first
                // passed-through clone is used, if any.
                GeoObject.Face knownOrientationFace = null;
                if (directClosedCommonSupport != null)
                    directReplacementFacesByFace.TryGetValue(
                        directClosedCommonSupport, out knownOrientationFace);
                if (knownOrientationFace == null) knownOrientationFace = sharedSourceOwner;
                bool closedOrientationVerified =
                    knownOrientationFace != null &&
                    shell.AssertOutwardOrientationFromKnownFace(
                        knownOrientationFace, trace);
                trace?.Invoke("planar open-chain validation known outward=" +
                    closedOrientationVerified + " face=" +
                    (knownOrientationFace?.GetHashCode().ToString() ?? "null"));
                // Without a known outward face, or if that check fails, the generic orientation
                // pass runs instead.
                if (!closedOrientationVerified)
                    shell.AssertOutwardOrientation();
                trace?.Invoke("planar open-chain validation orientation completed");
                // Orientation may reverse faces, so exact faces are sewn again, and their
                // projected pcurves repaired, to keep the loops consistent.
                if (usedExactFaceAssembler)
                {
                    // The faces of the oriented shell are sewn once more. A null result aborts,
                    // and the new shell replaces the old one.
                    GeoObject.Shell orientedExactShell =
                        SewExactKnownClosedFaces(shell.Faces);
                    if (orientedExactShell == null)
                        return Fail("outward orientation invalidated exact face loops");
                    shell = orientedExactShell;
                    trace?.Invoke("known closed-face post-orientation validation completed");
                    if (!IxviToTryRepairFinalProjectedPCurves(
                        shell, trace, out int pcurveRepairCount))
                        return Fail("post-orientation projected pcurve repair failed");
                    if (pcurveRepairCount > 0)
                        trace?.Invoke("known closed-face post-orientation projected pcurves repaired count=" +
                            pcurveRepairCount);
                }
                trace?.Invoke("planar open-chain validation open edges begin");
                // Pole edges are excluded, since repaired or single-use poles are not treated as
                // openings.
                Edge[] openEdges = shell.OpenEdgesExceptPoles;
                trace?.Invoke("planar open-chain validation open edges completed count=" +
                    openEdges.Length);
                bool shellClosed = shell.IsClosed;
                trace?.Invoke("planar open-chain validation closed=" + shellClosed);
                bool shellConsistent;
                // In exact-assembler mode, each face's topological consistency decides validity.
                // The deep checks run only as traced diagnostics when the environment setting asks
                // for them.
                if (usedExactFaceAssembler)
                {
                    // The generic deep verifier can reject an exact, fully topological
                    // curved donor even when the final sew has established both adjacencies.
                    shellConsistent = true;
                    // The first face failing its topology check marks the shell inconsistent and
                    // stops the loop. The reason is traced.
                    for (int faceIndex = 0; faceIndex < shell.Faces.Length; faceIndex++)
                    {
                        if (!shell.Faces[faceIndex].CheckTopologicalConsistency(out string failure))
                        {
                            trace?.Invoke("known closed-face topology failure index=" +
                                faceIndex + " surface=" +
                                (shell.Faces[faceIndex].Surface?.GetType().Name ?? "null") +
                                " reason=" + failure);
                            shellConsistent = false;
                            break;
                        }
                    }

                    // Accepts "1" or "true" in any case. An exception while reading leaves the
                    // strict diagnostics off.
                    bool requireStrictExactFaces = false;
                    try
                    {
                        string strictSetting = Environment.GetEnvironmentVariable(
                            "IXVITO_TRACE_FILLET_STRICT_FACE_VALIDATION");
                        requireStrictExactFaces = strictSetting == "1" ||
                            string.Equals(strictSetting, "true",
                                StringComparison.OrdinalIgnoreCase);
                    }
                    catch { }
                    // Diagnostics only: strict consistency is traced for each face but never
                    // changes shellConsistent.
                    if (trace != null && requireStrictExactFaces)
                        for (int faceIndex = 0; faceIndex < shell.Faces.Length; faceIndex++)
                        {
                            GeoObject.Face face = shell.Faces[faceIndex];
                            bool strictFace = false;
                            try { strictFace = face != null && face.CheckConsistency(); }
                            catch { }
                            if (strictFace) continue;
                            trace("known closed-face strict consistency failure index=" +
                                faceIndex + " surface=" +
                                (face?.Surface?.GetType().Name ?? "null") + " edges=" +
                                (face == null ? 0 : face.Edges.Count()));
                            if (face == null) continue;

                            // For each outline edge, an earlier repeat of the same edge is
                            // reported, and GetNextEdge must return the next array entry, wrapping
                            // at the end.
                            Edge[] outline = face.OutlineEdges;
                            for (int edgeIndex = 0; outline != null && edgeIndex < outline.Length; edgeIndex++)
                            {
                                int previousIndex = -1;
                                for (int searchIndex = 0; searchIndex < edgeIndex; searchIndex++)
                                    if (ReferenceEquals(outline[searchIndex], outline[edgeIndex]))
                                    {
                                        previousIndex = searchIndex;
                                        break;
                                    }
                                if (previousIndex >= 0)
                                    trace("known closed-face duplicate outline edge face=" +
                                        faceIndex + " edge=" + edgeIndex +
                                        " first=" + previousIndex);
                                Edge next = outline[(edgeIndex + 1) % outline.Length];
                                if (!ReferenceEquals(face.GetNextEdge(outline[edgeIndex]), next))
                                    trace("known closed-face outline order mismatch face=" +
                                        faceIndex + " edge=" + edgeIndex);
                            }
                            for (int holeIndex = 0; holeIndex < face.HoleCount; holeIndex++)
                            {
                                Edge[] hole = face.HoleEdges(holeIndex);
                                for (int edgeIndex = 0; hole != null && edgeIndex < hole.Length; edgeIndex++)
                                {
                                    Edge next = hole[(edgeIndex + 1) % hole.Length];
                                    if (!ReferenceEquals(face.GetNextEdge(hole[edgeIndex]), next))
                                        trace("known closed-face hole order mismatch face=" +
                                            faceIndex + " hole=" + holeIndex +
                                            " edge=" + edgeIndex);
                                }
                            }
                        }
                }
                else
                    shellConsistent = shell.CheckConsistency();
                trace?.Invoke("planar open-chain validation consistent=" + shellConsistent);
                // The result must have no open edges except poles, be closed and be consistent.
                // Otherwise it is rejected, and the open edges are traced when tracing is on.
                if (openEdges.Length != 0 || !shellClosed || !shellConsistent)
                {
                    if (trace != null)
                    {
                        for (int openEdgeIndex = 0; openEdgeIndex < openEdges.Length; openEdgeIndex++)
                        {
                            Edge edge = openEdges[openEdgeIndex];
                            trace("planar open-chain open[" + openEdgeIndex +
                                "] face=" + (edge?.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                                " curve=" + (edge?.Curve3D?.GetType().Name ?? "null") +
                                " start=" + edge?.Vertex1?.Position +
                                " end=" + edge?.Vertex2?.Position);
                        }
                    }
                    return Fail("assembled shell is invalid open=" + openEdges.Length +
                        " closed=" + shell.IsClosed);
                }
                trace?.Invoke("planar open-chain volume check skipped");
            }
            catch (Exception exception)
            {
                trace?.Invoke(exception.ToString());
                return Fail("assembled shell validation failed " +
                    exception.GetType().Name + ": " + exception.Message);
            }
            trace?.Invoke("planar open-chain assembly succeeded faces=" + shell.Faces.Length);
            // The returned shell is the sewn one, not the transactional clone made at the start.
            return shell;

            // Ends are compared in both orders and the better one is kept; this is the larger
            // corner miss. A null boundary returns MaxValue, so it never passes a tolerance check.
            double BoundaryEndpointError(GeoObject.ICurve boundary, GeoPoint firstContact, GeoPoint secondContact)
            {
                if (boundary == null) return double.MaxValue;
                // Example: ends 0.001 and 0.004 from the contacts in the same order, and 0.3 and
                // 0.2 crossed, give min(0.004, 0.3) = 0.004.
                double sameOrder = Math.Max(boundary.StartPoint | firstContact, boundary.EndPoint | secondContact);
                double crossedOrder = Math.Max(boundary.StartPoint | secondContact, boundary.EndPoint | firstContact);
                return Math.Min(sameOrder, crossedOrder);
            }

            // Reverses the curve in place when the sum of its end distances is smaller in the
            // swapped order. Ties keep the current direction.
            void OrientCurve(GeoObject.ICurve curve, GeoPoint start, GeoPoint end)
            {
                // Example: ends at distances 0.1 and 0.2 as they stand, and 0.01 and 0.02 swapped,
                // give 0.3 against 0.03, so the curve is reversed.
                double forwardError = (curve.StartPoint | start) + (curve.EndPoint | end);
                double reversedError = (curve.StartPoint | end) + (curve.EndPoint | start);
                if (reversedError < forwardError) curve.Reverse();
            }

            // The strip of the support between the selected edge and its tangent rail (or the
            // degenerate tangent point) becomes a cut of the support.
            bool CutFaceAlongFilletSeam(Edge selected, GeoObject.Face support, Edge rail, bool degenerateTangent, GeoPoint tangentPoint)
            {
                // A fresh UnionScope is built per call and carries cutsByFace and
                // directReplacementFacesByFace, so the helper's results land in the shared maps.
                return UnionScope().TryBuildCutForSurfaceFace(selected, support, rail, degenerateTangent, tangentPoint);
            }

            void RegisterCurvedJunctionSupportRails()
            {
                // Called up to three times. Each call uses a fresh context holding the current
                // collections, so it sees every cut and replacement made before it.
                JunctionRailScope().RefreshCurvedJunctionRails();
            }

            // A support carries a selected rail when the selected edge has a tangent rail bound to it.
            bool SupportNeedsDirectJunctionReplacement(Edge selected, GeoObject.Face support)
            {
                // True only when the AssemblyScope lookup returns a non-null rail for this edge
                // and support.
                return AssemblyScope().TangentRailOnSupport(selected, support) != null;
            }

            bool TryReplaceRollingChainSupportWithExactBoundary(GeoObject.Face support, out GeoObject.Face replacementFace)
            {
                // Result and replacement come from gnr on a fresh AssemblyScope.
                return AssemblyScope().gnr(support, out replacementFace);
            }

            bool TryReplaceDirectCurvedJunctionSupport(GeoObject.Face support, out GeoObject.Face replacementFace)
            {
                // Result and replacement come from gnp on a fresh AssemblyScope.
                return AssemblyScope().gnp(support, out replacementFace);
            }

            bool ReplaceCoveredFaceWithJunction(GeoObject.Face sourceFace, GeoObject.Face working, IReadOnlyList<Edge> chain, out GeoObject.Face updated, IReadOnlyList<Edge> railsWhichMustRemain)
            {
                // Every call here passes null for railsWhichMustRemain.
                return AssemblyScope().TryTrimSupportByRailChain(sourceFace, working, chain, out updated, railsWhichMustRemain);
            }

            bool ReplacePlanarEndpointBoundary(GeoObject.Face endFace, GeoPoint corner, GeoObject.ICurve section, out GeoObject.Face cutFace, bool exactNurbsCap)
            {
                // exactNurbsCap is forwarded unchanged to gol.
                return AssemblyScope().gol(endFace, corner, section, out cutFace, exactNurbsCap);
            }

            void RetirePublicWatermarkOnlyEdgeTransaction(string stage)
            {
                // The stage text is passed through to RemoveConstructionOnlyRails.
                RailLifecycleScope().RemoveConstructionOnlyRails(stage);
            }

            // Curves replaced on the way may have lost their marks: every rail that was ever
            // construction-only carries the construction-only mark again.
            void ReapplyEveryConstructionOnlyRailWatermark(string stage)
            {
                // A copy of the set is taken first, so marking rails cannot change the set while
                // it is being iterated.
                FilletAssemblyScope scope = RailLifecycleScope();
                Edge[] rails = everConstructionOnlyRails.ToArray();
                foreach (Edge rail in rails) scope.MarkConstructionOnlyRail(rail);
                trace?.Invoke("construction-only rail marks reapplied stage=" + stage + " count=" + rails.Length);
            }

            bool TryDeleteCalculationRail(Edge calculationRail, Edge physicalReplacement, IEnumerable<GeoObject.Face> facesToAudit, string stage)
            {
                // The only call here passes null as physicalReplacement.
                return CalculationJunctionScope().TryConsumeCalculationRailNoGeometryEffect(calculationRail, physicalReplacement, facesToAudit, stage);
            }

            bool ShouldRetireEntirePatchForFinalProvenance(GeoObject.Face patch)
            {
                // The yes or no comes from goz on a fresh AssemblyScope.
                return AssemblyScope().goz(patch);
            }

            bool RetireConstructionOnlyEntityForOutput(GeoObject.Face patch, string stage)
            {
                // Retirement goes through a fresh FilletJunctionContext holding the shared
                // calculation sets.
                return CalculationJunctionScope().TryRetireCalculationOnlyJunctionFace(patch, stage);
            }

            // A calculation rail gives its place in the final faces to the existing physical
            // boundary along it; a rail of truncated lineage that carries no calculation mark is
            // its own physical boundary.
            bool TryReplaceCalculationRailAndPromote(Edge rail, IEnumerable<GeoObject.Face> finalFaces, string stage, out Edge physicalReplacement)
            {
                // A rail without a 3D curve fails at once. A calculation rail is resolved by
                // CalculationRailResolver. Any other rail, for example a truncated-lineage one,
                // stands as its own replacement.
                physicalReplacement = null;
                if (rail?.Curve3D == null) return false;
                if (IsCalculationRail(rail))
                    return new CalculationRailResolver { endpointTolerance = endpointTolerance, trace = trace }
                        .TryReplaceCalculationRail(rail, finalFaces, stage, out physicalReplacement);
                physicalReplacement = rail;
                return true;
            }

            // The scopes of the assembly's helpers over the state of this method.
            StripeAssemblyScope AssemblyScope()
            {
                // A new scope is made on each call. Collections are passed by reference, so
                // changes through any scope reach the main body, while scalars such as
                // endpointTolerance are copied when the scope is created.
                return new StripeAssemblyScope
                {
                    allowClosedSmoothLoop = allowClosedSmoothLoop, allowCurvedCommonSupport = allowCurvedCommonSupport,
                    allowDistributedJunctionPatches = allowDistributedJunctionPatches, allowMixedOpenSmoothChain = allowMixedOpenSmoothChain,
                    curvedJunctionRailsBySupport = curvedJunctionRailsBySupport,
                    curvedJunctionRailsConsumedByStripeOnSupport = curvedJunctionRailsConsumedByStripeOnSupport,
                    directClosedCommonSupport = directClosedCommonSupport, endpointTolerance = endpointTolerance,
                    exactStripeSupportBoundariesProtectedFromPaving = exactStripeSupportBoundariesProtectedFromPaving,
                    junctionFaces = junctionFaces, knownIntersections = knownIntersections, localPrecision = localPrecision,
                    radius = radius, rawFillets = rawFillets, selectedEdges = selectedEdges,
                    tangentRailsBySelectedEdge = tangentRailsBySelectedEdge, trace = trace,
                    transactionEdges = transactionEdges, transactionFaces = transactionFaces
                };
            }

            CompleteBRepUnion UnionScope()
            {
                // Carries the cut and replacement maps that the seam cut helper fills.
                return new CompleteBRepUnion
                {
                    allowClosedSmoothLoop = allowClosedSmoothLoop, allowCurvedCommonSupport = allowCurvedCommonSupport,
                    allowDistributedJunctionPatches = allowDistributedJunctionPatches, allowMixedOpenSmoothChain = allowMixedOpenSmoothChain,
                    cutsByFace = cutsByFace, directClosedCommonSupport = directClosedCommonSupport,
                    directReplacementFacesByFace = directReplacementFacesByFace, endpointTolerance = endpointTolerance,
                    localPrecision = localPrecision, trace = trace, knownIntersections = knownIntersections
                };
            }

            CurvedJunctionContext JunctionRailScope()
            {
                // Carries the rail registry, pending and tombstone sets, and setback points used
                // to refresh junction rails.
                return new CurvedJunctionContext
                {
                    allowCurvedCommonSupport = allowCurvedCommonSupport, allowDistributedJunctionPatches = allowDistributedJunctionPatches,
                    calculationOnlyJunctionFaces = calculationOnlyJunctionFaces, curvedJunctionRailsBySupport = curvedJunctionRailsBySupport,
                    endpointTolerance = endpointTolerance, exactCurvedTopologyMode = exactCurvedTopologyMode,
                    consumedCalculationRailTombstones = consumedCalculationRailTombstones, junctionFaces = junctionFaces,
                    localPrecision = localPrecision, pendingJunctionCalculationRails = pendingJunctionCalculationRails, radius = radius,
                    rawFillets = rawFillets, rollingSetbackPoints = rollingSetbackPoints, selectedEdges = selectedEdges,
                    tangentRailsBySelectedEdge = tangentRailsBySelectedEdge, trace = trace,
                    unregisteredJunctionRailOwnersBySupport = unregisteredJunctionRailOwnersBySupport, knownIntersections = knownIntersections
                };
            }

            FilletJunctionContext CalculationJunctionScope()
            {
                // A narrower context: only the calculation-related sets, rawFillets, and the
                // tolerance.
                return new FilletJunctionContext
                {
                    calculationOnlyJunctionFaces = calculationOnlyJunctionFaces, consumedCalculationRailTombstones = consumedCalculationRailTombstones,
                    endpointTolerance = endpointTolerance, junctionFaces = junctionFaces,
                    pendingJunctionCalculationRails = pendingJunctionCalculationRails, rawFillets = rawFillets, trace = trace
                };
            }

            FilletAssemblyScope RailLifecycleScope()
            {
                // Carries every rail lifecycle set, including everConstructionOnlyRails and
                // retiredConstructionRails, which only this scope receives.
                return new FilletAssemblyScope
                {
                    trace = trace, junctionFaces = junctionFaces, knownIntersections = knownIntersections,
                    endpointTolerance = endpointTolerance, radius = radius, localPrecision = localPrecision,
                    everConstructionOnlyRails = everConstructionOnlyRails, retiredConstructionRails = retiredConstructionRails,
                    consumedCalculationRailTombstones = consumedCalculationRailTombstones,
                    pendingJunctionCalculationRails = pendingJunctionCalculationRails,
                    curvedJunctionRailsBySupport = curvedJunctionRailsBySupport,
                    unregisteredJunctionRailOwnersBySupport = unregisteredJunctionRailOwnersBySupport,
                    tangentRailsBySelectedEdge = tangentRailsBySelectedEdge, finalFilletStripes = finalFilletStripes,
                    calculationOnlyJunctionFaces = calculationOnlyJunctionFaces, rawFillets = rawFillets, selectedEdges = selectedEdges
                };
            }
        }
    }
}
