using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Returns candidate ruled faces that fill the gap between two edges whose endpoints
        /// pairwise meet. The list is empty on null edges or curves, when the ends are too far
        /// apart, or when an exception is caught. Otherwise it holds up to four faces: two
        /// parameter directions, each possibly with its reversed-orientation copy.
        /// </summary>
        private List<RalveLin.GeoObject.Face> IxviToMakeTwoEdgeRuledGapFaces(Edge firstEdge, Edge secondEdge) {
            var result = new List<RalveLin.GeoObject.Face>();
            if (firstEdge == null || secondEdge == null || firstEdge.Curve3D == null || secondEdge.Curve3D == null) return result;

            // Example: if precision is 1e-6 and precision * 100 is the larger term, tol is 1e-4,
            // so the summed endpoint gaps below may be at most 1e-3.
            double tol = Math.Max(Precision.eps * 1000.0, precision * 100.0);
            try {
                // The curves are cloned so that the Reverse calls below leave the edges' own
                // curves unchanged.
                RalveLin.GeoObject.ICurve firstCurve = firstEdge.Curve3D.Clone();
                RalveLin.GeoObject.ICurve secondCurve = secondEdge.Curve3D.Clone();
                if (firstCurve == null || secondCurve == null) return result;

                // Both pairings of endpoints are measured, and the cheaper one sets the
                // orientation. If the second curve runs the other way, crossDistance is near zero
                // while sameDistance is about twice the gap length, so the second curve is
                // reversed to match the first.
                double sameDistance = firstCurve.StartPoint | secondCurve.StartPoint;
                sameDistance += firstCurve.EndPoint | secondCurve.EndPoint;
                double crossDistance = firstCurve.StartPoint | secondCurve.EndPoint;
                crossDistance += firstCurve.EndPoint | secondCurve.StartPoint;
                if (crossDistance < sameDistance) {
                    secondCurve.Reverse();
                    sameDistance = crossDistance;
                }
                // Both endpoint pairs together must lie within ten times tol, so the two curves
                // bound a closed sliver. Otherwise no face is made.
                if (sameDistance > tol * 10.0) return result;

                // Attributes are copied from the first face found on either edge; the candidates
                // are still built if none is found.
                RalveLin.GeoObject.Face sourceFace = firstEdge.PrimaryFace ?? firstEdge.SecondaryFace ?? secondEdge.PrimaryFace ?? secondEdge.SecondaryFace;
                IxviToAddTwoEdgeRuledGapCandidate(result, firstCurve, secondCurve, sourceFace);
                // A second candidate uses both curves reversed, which runs the ruled surface the
                // opposite way in its parameters.
                RalveLin.GeoObject.ICurve reversedFirst = firstCurve.Clone();
                RalveLin.GeoObject.ICurve reversedSecond = secondCurve.Clone();
                if (reversedFirst != null && reversedSecond != null) {
                    reversedFirst.Reverse();
                    reversedSecond.Reverse();
                    IxviToAddTwoEdgeRuledGapCandidate(result, reversedFirst, reversedSecond, sourceFace);
                }
            } catch (Exception e) {
                IxviToTraceUnion("IxviToMakeTwoEdgeRuledGapFaces failed " + e.GetType().Name + ":" + e.Message);
            }
            return result;
        }

        /// <summary>
        /// Adds zero, one or two faces to result. It builds a ruled surface between the curves,
        /// trimmed to the unit parameter square, and flips the face once if it fails
        /// CheckConsistency, dropping it if it still fails. When a face is kept, an
        /// orientation-reversed clone is also added if that clone passes the check.
        /// </summary>
        private void IxviToAddTwoEdgeRuledGapCandidate(List<RalveLin.GeoObject.Face> result, RalveLin.GeoObject.ICurve firstCurve, RalveLin.GeoObject.ICurve secondCurve, RalveLin.GeoObject.Face sourceFace) {
            if (result == null || firstCurve == null || secondCurve == null) return;
            try {
                // Fresh clones are used because the caller reuses its curves, reversing copies of
                // them for the second candidate.
                var surface = new RuledSurface(firstCurve.Clone(), secondCurve.Clone());
                RalveLin.GeoObject.Face face = RalveLin.GeoObject.Face.MakeFace(surface, new SimpleShape(Border.MakeRectangle(0, 1, 0, 1)));
                if (face == null) return;
                if (!face.CheckConsistency()) {
                    face.ReverseOrientation();
                    if (!face.CheckConsistency()) return;
                }
                if (sourceFace != null) face.CopyAttributes(sourceFace);
                result.Add(face);

                var reversed = face.Clone() as RalveLin.GeoObject.Face;
                if (reversed != null) {
                    reversed.ReverseOrientation();
                    if (reversed.CheckConsistency()) result.Add(reversed);
                }
            } catch (Exception e) {
                IxviToTraceUnion("IxviToAddTwoEdgeRuledGapCandidate failed " + e.GetType().Name + ":" + e.Message);
            }
        }

        /// <summary>
        /// Cleanup for a patch that was added and then rejected, so its edges no longer point at
        /// it. Exceptions are ignored because the patch is being discarded anyway.
        /// </summary>
        private void IxviToDisconnectRejectedPatchFace(RalveLin.GeoObject.Face face) {
            if (face == null) return;
            try {
                face.DisconnectAllEdges();
            } catch { }
        }

        /// <summary>
        /// True when the two edges join the same pair of vertices in either direction, as judged by
        /// IxviToSameLoopVertex.
        /// </summary>
        private bool IxviToTwoEdgesShareBothLoopVertices(Edge first, Edge second) {
            if (first == null || second == null) return false;
            return (IxviToSameLoopVertex(first.Vertex1, second.Vertex1) && IxviToSameLoopVertex(first.Vertex2, second.Vertex2)) ||
                   (IxviToSameLoopVertex(first.Vertex1, second.Vertex2) && IxviToSameLoopVertex(first.Vertex2, second.Vertex1));
        }

        /// <summary>
        /// Returns true only after IxviToAcceptClosedMissingFaceFix accepts a closed shell, or on
        /// the exact cylinder path below. Input faces are tried in turn, and the shell is changed
        /// in place.
        /// </summary>
        private bool TryFixMissingFacesFastByLoops(RalveLin.GeoObject.Shell shell) {
            Edge[] openEdges = shell.OpenEdgesExceptPoles;
            // Fewer than three open edges cannot close a loop. More than 64 leaves this fast path
            // so its cost stays bounded.
            if (openEdges == null || openEdges.Length < 3 || openEdges.Length > 64) return false;

            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops collect start openEdges=" + openEdges.Length);
            List<Edge[]> loops = IxviToCollectClosedOpenEdgeLoops(openEdges);
            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops collect done loops=" + loops.Count);
            if (loops.Count == 0) return false;

            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops openEdges=" + openEdges.Length + " loops=" + loops.Count);
            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops original faces start");
            HashSet<RalveLin.GeoObject.Face> originalFaces = IxviToGetOriginalFacesForMissingFaceFix();
            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops original faces=" + originalFaces.Count);
            if (originalFaces.Count == 0) return false;
            // Tracing only; it has no effect on the repair.
            if (IxviToTraceUnionEnabled || IxviToTraceBRepOperationEnabled) IxviToTraceMissingFaceLoopFits(loops, originalFaces);

            // Set when the compound path adds any face, and never reset across later faces. The
            // final check below depends on it.
            bool accepted = false;
            int faceIndex = 0;
            foreach (RalveLin.GeoObject.Face originalFace in originalFaces) {
                faceIndex++;
                if (originalFace == null || originalFace.Surface == null || originalFace.Area == null) continue;
                IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops face " + faceIndex + "/" + originalFaces.Count + " " + IxviToFaceBrief(originalFace));

                var fittedLoops = new List<RalveLin.Curve2D.ICurve2D>();
                var fittedLoopEdges = new List<Edge[]>();
                int fittedLoopCount = 0;
                foreach (Edge[] loop in loops) {
                    bool fits = true;
                    double fitTolerance = IxviToMissingFaceFitTolerance(originalFace);
                    for (int i = 0; i < loop.Length; i++) {
                        // A loop fits a face only if every one of its edges fits within the face's
                        // tolerance; one miss drops the whole loop.
                        if (!IxviToOpenEdgeFitsFace(loop[i], originalFace, fitTolerance)) {
                            fits = false;
                            break;
                        }
                    }
                    if (!fits) continue;

                    Edge[] orderedLoop;
                    bool[] forward;
                    // forward[i] tells whether orderedLoop[i] is walked from Vertex1 to Vertex2.
                    // It is used below to orient each projected curve.
                    if (!IxviToTryOrderOpenEdgeLoop(loop, out orderedLoop, out forward)) continue;

                    // Marks where this loop's curves start in fittedLoops, so a failed projection
                    // removes only this loop's curves and keeps those of earlier loops.
                    int loopStart = fittedLoops.Count;
                    for (int i = 0; i < orderedLoop.Length; i++) {
                        Edge edge = orderedLoop[i];
                        if (edge == null || edge.Curve3D == null) {
                            fittedLoops.RemoveRange(loopStart, fittedLoops.Count - loopStart);
                            fits = false;
                            break;
                        }
                        var projected = originalFace.Surface.GetProjectedCurve(edge.Curve3D, 0.0);
                        if (projected == null) {
                            fittedLoops.RemoveRange(loopStart, fittedLoops.Count - loopStart);
                            fits = false;
                            break;
                        }
                        // Shifts the projected curve into the face domain's period, so that loops
                        // on periodic surfaces join up in parameter space.
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(originalFace.Surface, originalFace.Domain, projected);
                        // Reversed curves follow the loop's direction, so consecutive 2D curves
                        // run head to tail.
                        if (!forward[i]) projected.Reverse();
                        // The 3D edge rides along with the 2D curve so that CompoundShape segments
                        // can be traced back to shell edges later.
                        projected.UserData.Add("usedEdge", edge);
                        fittedLoops.Add(projected);
                    }
                    if (fits) {
                        fittedLoopCount++;
                        // The loops list already holds ordered loops from
                        // IxviToCollectClosedOpenEdgeLoops, so the loop is stored as it is.
                        fittedLoopEdges.Add(loop);
                    }
                }
                // A face needs at least one fitting loop and three curves in total before any
                // patch is tried.
                if (fittedLoopCount == 0 || fittedLoops.Count < 3) continue;
                IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops candidate " + IxviToFaceBrief(originalFace) + " loops=" + fittedLoopCount + " curves=" + fittedLoops.Count);

                // A single loop on a cylinder or swept surface is first tried as a direct patch,
                // except in a union that has a swept or pipe reference shell.
                if (fittedLoopEdges.Count == 1 && (originalFace.Surface is RalveLin.GeoObject.ICylinder || originalFace.Surface is GeneralSweptCurve)) {
                    if (operation == Operation.union && IxviToUnionHasSweptOrPipeReferenceShell()) {
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops skip direct swept/cylinder patch " + IxviToFaceBrief(originalFace));
                    } else {
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops direct make start " + IxviToFaceBrief(originalFace));
                        RalveLin.GeoObject.Face directFace = IxviToTryMakeFaceFromOrderedOpenEdges(originalFace, fittedLoopEdges[0], false);
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops direct make done null=" + (directFace == null));
                        if (directFace != null) {
                            // Add, reconnect and test: the patch stays only if no open edges
                            // remain and the shell is accepted. Otherwise it is removed and
                            // disconnected so the next attempt starts from the earlier shell.
                            shell.AddIntegratedFace(directFace, true);
                            try { shell.TryConnectOpenEdges(); } catch { }
                            int openAfter = shell.OpenEdgesExceptPoles.Length;
                            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops added direct " + IxviToFaceBrief(originalFace) + " openAfter=" + openAfter);
                            if (openAfter == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastByLoops direct")) {
                                return true;
                            }
                            shell.RemoveFace(directFace);
                            IxviToDisconnectRejectedPatchFace(directFace);
                        }
                    }
                }

                // Any single loop, on any surface type, is also tried as an ordered patch. Unlike
                // the direct attempt, this one first rejects a patch that duplicates an opposite
                // face.
                if (fittedLoopEdges.Count == 1) {
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops ordered make start " + IxviToFaceBrief(originalFace));
                    RalveLin.GeoObject.Face orderedFace = IxviToTryMakeFaceFromOrderedOpenEdges(originalFace, fittedLoopEdges[0], false);
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops ordered make done null=" + (orderedFace == null));
                    if (orderedFace != null) {
                        // The rejection disconnects the patch itself, and continue moves on to the
                        // next input face without trying the compound path.
                        if (IxviToRejectCoincidentOppositePatch(orderedFace)) continue;
                        shell.AddIntegratedFace(orderedFace, true);
                        try { shell.TryConnectOpenEdges(); } catch { }
                        int openAfter = shell.OpenEdgesExceptPoles.Length;
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops added ordered " + IxviToFaceBrief(originalFace) + " openAfter=" + openAfter);
                        if (openAfter == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastByLoops ordered")) {
                            return true;
                        }
                        shell.RemoveFace(orderedFace);
                        IxviToDisconnectRejectedPatchFace(orderedFace);
                    }
                    // In a difference with swept or pipe shells, a single loop of more than four
                    // curves does not go on to the compound path.
                    if (operation == Operation.difference && IxviToOperationHasSweptOrPipeShell() && fittedLoops.Count > 4) {
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops skip compound for swept difference " + IxviToFaceBrief(originalFace) + " curves=" + fittedLoops.Count);
                        continue;
                    }
                }
                // Several loops on a plane become one patch per loop, all added before
                // reconnecting. Success also requires that the shell forms at most one face
                // component.
                if (fittedLoopEdges.Count > 1 && originalFace.Surface is RalveLin.GeoObject.PlaneSurface) {
                    var directedPlanePatches = new List<RalveLin.GeoObject.Face>();
                    bool directedPlaneOk = true;
                    for (int loopIndex = 0; loopIndex < fittedLoopEdges.Count; loopIndex++) {
                        RalveLin.GeoObject.Face patch = IxviToTryMakeFaceFromOrderedOpenEdges(originalFace, fittedLoopEdges[loopIndex], true);
                        // If any loop fails, patches already added are removed by the rollback
                        // loop below.
                        if (patch == null) { directedPlaneOk = false; break; }
                        directedPlanePatches.Add(patch);
                        shell.AddIntegratedFace(patch, true);
                    }
                    if (directedPlaneOk) {
                        try { shell.TryConnectOpenEdges(); } catch { }
                        int openAfter = shell.OpenEdgesExceptPoles.Length;
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops added direct planar loops " + IxviToFaceBrief(originalFace) + " faces=" + directedPlanePatches.Count + " openAfter=" + openAfter);
                        if (openAfter == 0 && IxviToFaceComponentCount(shell) <= 1 &&
                            IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastByLoops direct planar loops")) {
                            return true;
                        }
                    }
                    // Rolls back in reverse order of addition. It runs after a failed acceptance
                    // and after a partial build, and the compound path is then skipped for this
                    // face.
                    for (int i = directedPlanePatches.Count - 1; i >= 0; i--) {
                        RalveLin.GeoObject.Face patch = directedPlanePatches[i];
                        try { shell.RemoveFace(patch); } catch { }
                        IxviToDisconnectRejectedPatchFace(patch);
                    }
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops skip compound for multi-loop plane " + IxviToFaceBrief(originalFace) + " loops=" + fittedLoopEdges.Count);
                    continue;
                }
                // Same per-loop scheme for cylinders, used only in differences that involve swept
                // or pipe shells.
                if (operation == Operation.difference && IxviToOperationHasSweptOrPipeShell() &&
                    fittedLoopEdges.Count > 1 && originalFace.Surface is RalveLin.GeoObject.ICylinder) {
                    var directedCylinderPatches = new List<RalveLin.GeoObject.Face>();
                    bool directedCylinderOk = true;
                    for (int loopIndex = 0; loopIndex < fittedLoopEdges.Count; loopIndex++) {
                        RalveLin.GeoObject.Face patch = IxviToTryMakeFaceFromOrderedOpenEdges(originalFace, fittedLoopEdges[loopIndex], true);
                        if (patch == null) { directedCylinderOk = false; break; }
                        directedCylinderPatches.Add(patch);
                        shell.AddIntegratedFace(patch, true);
                    }
                    if (directedCylinderOk) {
                        try { shell.TryConnectOpenEdges(); } catch { }
                        int openAfter = shell.OpenEdgesExceptPoles.Length;
                        IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops added direct cylinder loops " + IxviToFaceBrief(originalFace) + " faces=" + directedCylinderPatches.Count + " openAfter=" + openAfter);
                        if (openAfter == 0 && IxviToFaceComponentCount(shell) <= 1) {
                            // This path accepts without IxviToAcceptClosedMissingFaceFix. It
                            // records the shell in this field instead and returns true.
                            ixvitoExactDifferenceCylinderSeamRepairShell = shell;
                            IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops direct cylinder loops accepted exact closed single-component shell");
                            return true;
                        }
                    }
                    for (int i = directedCylinderPatches.Count - 1; i >= 0; i--) {
                        RalveLin.GeoObject.Face patch = directedCylinderPatches[i];
                        try { shell.RemoveFace(patch); } catch { }
                        IxviToDisconnectRejectedPatchFace(patch);
                    }
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops skip compound for multi-loop swept difference " + IxviToFaceBrief(originalFace) + " loops=" + fittedLoopEdges.Count);
                    continue;
                }

                // The compound path joins the curves of all fitted loops into simple shapes, each
                // an outline with holes, that can be matched back to edges.
                IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops compound start " + IxviToFaceBrief(originalFace) + " curves=" + fittedLoops.Count);
                CompoundShape compoundShape = CompoundShape.CreateFromList(fittedLoops.ToArray(), Precision.eps);
                IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops compound " + IxviToFaceBrief(originalFace) + " cs=" + (compoundShape == null ? "null" : compoundShape.SimpleShapes.Length.ToString()));
                if (compoundShape == null || compoundShape.SimpleShapes.Length == 0) continue;

                // Used only for the trace line after stitching.
                int openBefore = shell.OpenEdgesExceptPoles.Length;
                for (int i = 0; i < compoundShape.SimpleShapes.Length; i++) {
                    var groups = new List<Edge[]>();
                    var outer = new List<Edge>();
                    bool ok = true;
                    // Every segment of the outline must carry its usedEdge tag. A segment without
                    // one cannot be matched to an existing shell edge, so the whole simple shape
                    // is skipped.
                    foreach (RalveLin.Curve2D.ICurve2D c in compoundShape.SimpleShapes[i].Segments) {
                        if (c.UserData.Contains("usedEdge")) {
                            Edge edge = c.UserData.GetData("usedEdge") as Edge;
                            if (edge != null) outer.Add(edge);
                            c.UserData.Remove("usedEdge");
                        } else {
                            ok = false;
                            break;
                        }
                    }
                    // An outline needs at least three edges before any holes are read.
                    if (!ok || outer.Count < 3) continue;
                    groups.Add(outer.ToArray());

                    for (int h = 0; h < compoundShape.SimpleShapes[i].NumHoles; h++) {
                        var hole = new List<Edge>();
                        foreach (RalveLin.Curve2D.ICurve2D c in compoundShape.SimpleShapes[i].Hole(h).Segments) {
                            if (c.UserData.Contains("usedEdge")) {
                                Edge edge = c.UserData.GetData("usedEdge") as Edge;
                                if (edge != null) hole.Add(edge);
                                c.UserData.Remove("usedEdge");
                            } else {
                                ok = false;
                                break;
                            }
                        }
                        // An untagged hole segment sets ok to false and skips the shape. A hole
                        // with fewer than three edges only stops the scan, so the face is built
                        // from the outline and the holes collected before it.
                        if (!ok || hole.Count < 3) break;
                        groups.Add(hole.ToArray());
                    }
                    if (!ok) continue;

                    RalveLin.GeoObject.Face fixedFace = TryMakeFaceFromExistingOpenEdges(originalFace, groups);
                    // The ordered-edge builder is used as a fallback only when the shape has no
                    // holes.
                    if (fixedFace == null && groups.Count == 1) fixedFace = IxviToTryMakeFaceFromOrderedOpenEdges(originalFace, groups[0], false);
                    if (fixedFace == null || IxviToRejectCoincidentOppositePatch(fixedFace)) continue;
                    shell.AddIntegratedFace(fixedFace, true);
                    // Faces added on this path are not removed if the later checks fail. They
                    // remain in the shell while the next input face is tried.
                    accepted = true;
                }
                if (!accepted) continue;

                // Once all shapes for this face are added, the edges are reconnected, and any that
                // stay open get a tolerance-based stitch.
                try { shell.TryConnectOpenEdges(); } catch { }
                if (shell.OpenEdgesExceptPoles.Length > 0) {
                    // stitchTol is the largest of 100 times precision, 5e-6 times the face's
                    // extent size, and 1e-5. Example: with precision 1e-6 and an extent size of
                    // 100, it is max(1e-4, 5e-4, 1e-5) = 5e-4.
                    double stitchTol = Math.Max(Math.Max(precision * 100.0, originalFace.GetExtent(0.0).Size * 5e-6), 1e-5);
                    TryConnectOpenEdgePairsWithTolerance(shell, stitchTol, !IxviToShellContainsSweptOrPipeFaces(shell), shell.OpenEdgesExceptPoles, false, true, false);
                }
                int openAfterStitch = shell.OpenEdgesExceptPoles.Length;
                IxviToTraceUnion("TryFixMissingFacesFastByLoops added " + IxviToFaceBrief(originalFace) + " openBefore=" + openBefore + " openAfter=" + openAfterStitch);
                if (openAfterStitch == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastByLoops")) {
                    return true;
                }
            }
            // Compound patches from several faces may only close the shell together, so they get
            // one last acceptance check after the loop.
            if (accepted && shell.OpenEdgesExceptPoles.Length == 0) return IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastByLoops final");
            return false;
        }

        /// <summary>
        /// Collects the faces of shell1 and shell2 that have both a surface and an area. The set
        /// drops duplicates, and it is empty when both shells are null.
        /// </summary>
        private HashSet<RalveLin.GeoObject.Face> IxviToGetOriginalFacesForMissingFaceFix() {
            var result = new HashSet<RalveLin.GeoObject.Face>();
            if (shell1 != null) {
                foreach (RalveLin.GeoObject.Face face in shell1.Faces) {
                    if (face != null && face.Surface != null && face.Area != null) result.Add(face);
                }
            }
            if (shell2 != null) {
                foreach (RalveLin.GeoObject.Face face in shell2.Faces) {
                    if (face != null && face.Surface != null && face.Area != null) result.Add(face);
                }
            }
            return result;
        }

        /// <summary>
        /// Splits the open edges into components connected through shared vertices, as judged by
        /// IxviToSameLoopVertex. A component that orders into a single closed loop is kept whole.
        /// Otherwise the simple cycles found inside it are used, or, if there are none, the
        /// component is only traced.
        /// </summary>
        private List<Edge[]> IxviToCollectClosedOpenEdgeLoops(Edge[] openEdges) {
            var result = new List<Edge[]>();
            if (openEdges == null) return result;
            var remaining = new List<Edge>();
            for (int i = 0; i < openEdges.Length; i++) {
                Edge edge = openEdges[i];
                // Edges with a missing vertex are dropped, since they cannot be chained.
                if (edge != null && edge.Vertex1 != null && edge.Vertex2 != null) remaining.Add(edge);
            }

            // Each component grows by repeated passes over the remaining edges until a pass adds
            // nothing. This is quadratic, but the caller allows at most 64 edges.
            while (remaining.Count > 0) {
                var component = new List<Edge>();
                component.Add(remaining[0]);
                remaining.RemoveAt(0);
                bool added;
                do {
                    added = false;
                    // Walks backwards so that RemoveAt does not shift edges not yet visited.
                    for (int i = remaining.Count - 1; i >= 0; i--) {
                        if (IxviToEdgeTouchesComponent(remaining[i], component)) {
                            component.Add(remaining[i]);
                            remaining.RemoveAt(i);
                            added = true;
                        }
                    }
                } while (added);

                Edge[] orderedLoop;
                bool[] forward;
                // A component of fewer than three edges fails here and also yields no cycles
                // below, so it ends up in the trace branch.
                if (component.Count >= 3 && IxviToTryOrderOpenEdgeLoop(component.ToArray(), out orderedLoop, out forward)) {
                    result.Add(orderedLoop);
                    continue;
                }

                var cycles = IxviToCollectClosedOpenEdgeCycles(component);
                if (cycles.Count > 0) {
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops extracted cycles=" + cycles.Count + " from branched component edges=" + component.Count);
                    result.AddRange(cycles);
                } else {
                    IxviToTraceBRepRepair("TryFixMissingFacesFastByLoops open component not closed edges=" + component.Count);
                    IxviToTraceOpenComponentDetails(component);
                }
            }
            return result;
        }

        /// <summary>
        /// Finds simple cycles in a branched component of 3 to 32 edges. Endpoints are merged by
        /// distance into vertex indices, and every edge is used in turn as the start of a
        /// depth-first search back to its own start vertex. Each cycle is kept once, and only if it
        /// orders into a loop. The search stops after 48 cycles or 20000 steps.
        /// </summary>
        private List<Edge[]> IxviToCollectClosedOpenEdgeCycles(List<Edge> component) {
            var cycles = new List<Edge[]>();
            if (component == null || component.Count < 3 || component.Count > 32) return cycles;

            double tolerance = Math.Max(precision * 100.0, Precision.eps * 1000.0);
            var vertices = new List<GeoPoint>();
            int[] startIndex = new int[component.Count];
            int[] endIndex = new int[component.Count];
            // Matches by a linear scan, so a point merges with the first stored vertex within
            // tolerance. A new index is created only when none matches.
            int GetVertexIndex(Vertex vertex) {
                if (vertex == null) return -1;
                GeoPoint p = vertex.Position;
                for (int i = 0; i < vertices.Count; i++) {
                    if ((vertices[i] | p) <= tolerance) return i;
                }
                vertices.Add(p);
                return vertices.Count - 1;
            }

            for (int i = 0; i < component.Count; i++) {
                Edge edge = component[i];
                startIndex[i] = GetVertexIndex(edge == null ? null : edge.Vertex1);
                endIndex[i] = GetVertexIndex(edge == null ? null : edge.Vertex2);
                // A missing vertex, or an edge whose two ends merge into one vertex, aborts the
                // search with no cycles at all.
                if (startIndex[i] < 0 || endIndex[i] < 0 || startIndex[i] == endIndex[i]) return cycles;
            }

            // Maps each vertex index to the edges touching it, so every edge is listed under both
            // of its endpoints.
            var adjacency = new Dictionary<int, List<int>>();
            for (int i = 0; i < component.Count; i++) {
                List<int> list;
                if (!adjacency.TryGetValue(startIndex[i], out list)) {
                    list = new List<int>();
                    adjacency[startIndex[i]] = list;
                }
                list.Add(i);
                if (!adjacency.TryGetValue(endIndex[i], out list)) {
                    list = new List<int>();
                    adjacency[endIndex[i]] = list;
                }
                list.Add(i);
            }

            // The key is the sorted set of edge indices, so one cycle found from another start
            // edge or in the other direction counts once. Example: the paths 5,2,7 and 7,5,2 both
            // give "2,5,7".
            var cycleKeys = new HashSet<string>();
            int searchSteps = 0;

            void AddCycle(List<int> edgePath) {
                if (edgePath.Count < 3) return;
                int[] key = edgePath.ToArray();
                Array.Sort(key);
                string keyText = string.Join(",", key);
                if (!cycleKeys.Add(keyText)) return;
                Edge[] loop = new Edge[edgePath.Count];
                for (int i = 0; i < edgePath.Count; i++) loop[i] = component[edgePath[i]];
                Edge[] ordered;
                bool[] forward;
                if (IxviToTryOrderOpenEdgeLoop(loop, out ordered, out forward)) cycles.Add(ordered);
            }

            // Depth-first walk: it marks an edge as used, steps to the edge's other vertex,
            // records a cycle on reaching targetVertex, and undoes the mark when backtracking.
            void Search(int currentVertex, int targetVertex, bool[] usedEdges, List<int> edgePath) {
                if (cycles.Count >= 48 || ++searchSteps > 20000) return;
                List<int> list;
                if (!adjacency.TryGetValue(currentVertex, out list)) return;
                for (int listIndex = 0; listIndex < list.Count; listIndex++) {
                    int edgeIndex = list[listIndex];
                    if (usedEdges[edgeIndex]) continue;
                    int nextVertex = startIndex[edgeIndex] == currentVertex ? endIndex[edgeIndex] : startIndex[edgeIndex];
                    usedEdges[edgeIndex] = true;
                    edgePath.Add(edgeIndex);
                    if (nextVertex == targetVertex) AddCycle(edgePath);
                    else if (edgePath.Count < component.Count) Search(nextVertex, targetVertex, usedEdges, edgePath);
                    edgePath.RemoveAt(edgePath.Count - 1);
                    usedEdges[edgeIndex] = false;
                    if (cycles.Count >= 48 || searchSteps > 20000) return;
                }
            }

            // Each edge seeds a search that starts at its end vertex and aims to return to its
            // start vertex, so every cycle through that edge can be found.
            for (int first = 0; first < component.Count; first++) {
                bool[] usedEdges = new bool[component.Count];
                var edgePath = new List<int>();
                usedEdges[first] = true;
                edgePath.Add(first);
                Search(endIndex[first], startIndex[first], usedEdges, edgePath);
                if (cycles.Count >= 48 || searchSteps > 20000) break;
            }
            return cycles;
        }

        /// <summary>
        /// Tracing only. It merges endpoints within tolerance and counts the edge ends at each
        /// merged point; any count other than 2 marks where the component fails to close. It logs
        /// at most 16 such points and the first 24 edges.
        /// </summary>
        private void IxviToTraceOpenComponentDetails(List<Edge> component) {
            if (component == null || component.Count == 0) return;
            double tolerance = Math.Max(precision * 100.0, Precision.eps * 1000.0);
            var points = new List<GeoPoint>();
            var degrees = new List<int>();
            void AddEndpoint(Vertex vertex) {
                if (vertex == null) return;
                GeoPoint p = vertex.Position;
                for (int i = 0; i < points.Count; i++) {
                    if ((points[i] | p) <= tolerance) {
                        degrees[i]++;
                        return;
                    }
                }
                points.Add(p);
                degrees.Add(1);
            }
            for (int i = 0; i < component.Count; i++) {
                Edge edge = component[i];
                if (edge == null) continue;
                AddEndpoint(edge.Vertex1);
                AddEndpoint(edge.Vertex2);
            }
            int nonTwo = 0;
            for (int i = 0; i < points.Count; i++) {
                if (degrees[i] != 2) {
                    nonTwo++;
                    if (nonTwo <= 16) {
                        GeoPoint p = points[i];
                        IxviToTraceBRepRepair("open component vertex degree=" + degrees[i] + " p=" + p.x.ToString("G9") + "," + p.y.ToString("G9") + "," + p.z.ToString("G9"));
                    }
                }
            }
            IxviToTraceBRepRepair("open component vertices=" + points.Count + " nonDegree2=" + nonTwo + " tolerance=" + tolerance.ToString("G9"));
            for (int i = 0; i < component.Count && i < 24; i++) {
                Edge edge = component[i];
                if (edge != null) IxviToTraceBRepRepair("open component edge[" + i + "] " + IxviToDescribeBRepEdge(edge, edge.PrimaryFace));
            }
        }

        /// <summary>
        /// True if either endpoint of edge matches either endpoint of any edge already in the
        /// component.
        /// </summary>
        private bool IxviToEdgeTouchesComponent(Edge edge, List<Edge> component) {
            if (edge == null || component == null) return false;
            for (int i = 0; i < component.Count; i++) {
                Edge other = component[i];
                if (other == null) continue;
                if (IxviToSameLoopVertex(edge.Vertex1, other.Vertex1) || IxviToSameLoopVertex(edge.Vertex1, other.Vertex2) ||
                    IxviToSameLoopVertex(edge.Vertex2, other.Vertex1) || IxviToSameLoopVertex(edge.Vertex2, other.Vertex2)) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Detects a patch that only duplicates a face already bounded by the same edges. That
        /// holds when every edge leads to one single other face with exactly the same edge set, and
        /// the surfaces match within precision. The patch is then disconnected from its edges and
        /// true is returned, so callers skip it.
        /// </summary>
        private bool IxviToRejectCoincidentOppositePatch(RalveLin.GeoObject.Face patch) {
            // If an edge has no other face, a null entry enters this set, and with no other entry
            // the null check below returns false.
            RalveLin.GeoObject.Face[] opposite = (from e in patch.AllEdges select e.OtherFace(patch)).Distinct().ToArray();
            if (opposite.Length == 1) {
                RalveLin.GeoObject.Face face = opposite[0];
                if (face != null && new HashSet<Edge>(patch.AllEdges).SetEquals(face.AllEdges)) {
                    ModOp2D firstToSecond;
                    if (patch.Surface.SameGeometry(patch.Domain, face.Surface, face.Domain, precision, out firstToSecond)) {
                        foreach (Edge edge in patch.AllEdges) edge.DisconnectFromFace(patch);
                        IxviToTraceBRepRepair("missing-face repair rejected coincident opposite face");
                        return true;
                    }
                }
            }
            return false;
        }
    }
}
