using System;
using System.Collections.Generic;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Works on a clone of candidate.toRound, so the input shell is not edited. It returns a
        /// shell only if it ends with no open edges and is closed and consistent. Any null step,
        /// rejected boundary or exception inside the try block gives null. The candidate is passed
        /// by ref so every helper reads and traces through the same record.
        /// </summary>
        private static GeoObject.Shell IxviToTryBuildLocalPlanePlaneFilletShell(ref IxviToPlanePlaneLocalFilletCandidate candidate)
        {
            // The tolerance follows the radius and has a floor: radius 10 gives 1e-4, while a very
            // small radius falls back to Precision.eps * 1000.
            double localPrecision = Math.Max(candidate.radius * 1.0e-5, Precision.eps * 1000.0);

            // Clone fills these three maps from original to copy. Only faceByOriginal is read
            // later, to find the copy of each original face that must be cut.
            Dictionary<Edge, Edge> edgeDuplication = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> vertexDuplication = new Dictionary<Vertex, Vertex>();
            Dictionary<GeoObject.Face, GeoObject.Face> faceByOriginal = new Dictionary<GeoObject.Face, GeoObject.Face>();
            GeoObject.Shell copiedShell = candidate.toRound.Clone(edgeDuplication, vertexDuplication, faceByOriginal);
            // A failed clone ends the build at once, before any replacement work.
            if (copiedShell == null) return null;

            // Keyed by the candidate's start and finish end faces, the same keys as
            // candidate.originalFaces, so the cut loop below can look them up with originalFace.
            Dictionary<GeoObject.Face, GeoObject.Face> replacementCornerFaceByCopiedOriginal =
                new Dictionary<GeoObject.Face, GeoObject.Face>();
            GeoObject.Face startReplacement = null;
            GeoObject.Face finishReplacement = null;
            // Both reasons start as "not attempted". The && chain skips the finish attempt when
            // the start fails, so that text survives in the trace. A successful attempt sets its
            // reason to null, which the trace prints as "ok".
            string startReplacementFailureReason = "not attempted";
            string finishReplacementFailureReason = "not attempted";
            // Exact corner replacements are used only when start and finish are distinct faces and
            // both builds succeed. Otherwise neither is registered, and both end faces go through
            // the generic area cut below.
            if (!object.ReferenceEquals(candidate.startEndFace, candidate.finishEndFace) &&
                IxviToTryBuildPlanePlaneExactEndFaceReplacement(candidate.startEndFace, candidate.p0,
                candidate.primary0, candidate.secondary0, candidate.sectionArc, out startReplacement,
                out startReplacementFailureReason, ref candidate, localPrecision) &&
                IxviToTryBuildPlanePlaneExactEndFaceReplacement(candidate.finishEndFace, candidate.p1,
                candidate.primary1, candidate.secondary1, candidate.sectionArcAtEnd, out finishReplacement,
                out finishReplacementFailureReason, ref candidate, localPrecision))
            {
                replacementCornerFaceByCopiedOriginal[candidate.startEndFace] = startReplacement;
                replacementCornerFaceByCopiedOriginal[candidate.finishEndFace] = finishReplacement;
                candidate.trace?.Invoke("local plane-plane exact end-face corner replacement prepared");
            }
            else candidate.trace?.Invoke("local plane-plane exact end-face corner replacement unavailable" +
                (object.ReferenceEquals(candidate.startEndFace, candidate.finishEndFace)
                ? ": shared end face"
                : ": start=" + (startReplacementFailureReason ?? "ok") +
                  " finish=" + (finishReplacementFailureReason ?? "not attempted")));

            List<GeoObject.Face> facesToSew = null;
            Dictionary<GeoObject.Face, List<GeoObject.Face>> replacementFacesByOriginal = null;
            GeoObject.Face filletFace = null;
            try
            {
                // Starts with every face of the copy. Each cut face is then removed and replaced
                // by its rebuilt faces, or dropped when nothing of it remains.
                facesToSew = new List<GeoObject.Face>(copiedShell.Faces);
                replacementFacesByOriginal = new Dictionary<GeoObject.Face, List<GeoObject.Face>>();
                // Faces that are null or have no entry in cutsByFace stay in facesToSew as cloned.
                for (int faceIndex = 0; faceIndex < candidate.originalFaces.Length; ++faceIndex)
                {
                    GeoObject.Face originalFace = candidate.originalFaces[faceIndex];
                    List<Shapes.SimpleShape> cutPieces;
                    if (originalFace == null ||
                        !candidate.cutsByFace.TryGetValue(originalFace, out cutPieces)) continue;
                    GeoObject.Face copiedFace;
                    // A cut face that has no copy means the clone map is incomplete, so the whole
                    // build is abandoned.
                    if (!faceByOriginal.TryGetValue(originalFace, out copiedFace) || copiedFace == null)
                        return null;
                    GeoObject.Face exactReplacement;
                    // An exact end-face replacement takes the place of the area cut completely,
                    // and is recorded as the only replacement for that original.
                    if (replacementCornerFaceByCopiedOriginal.TryGetValue(originalFace, out exactReplacement))
                    {
                        facesToSew.Remove(copiedFace);
                        facesToSew.Add(exactReplacement);
                        replacementFacesByOriginal[originalFace] =
                            new List<GeoObject.Face>(new GeoObject.Face[] { exactReplacement });
                        continue;
                    }
                    // Cuts are applied one after another to the copied face's area. For a face
                    // with cut pieces A and B that is not additive, the result is (area − A) − B;
                    // for an additive end face it is (area ∪ A) ∪ B.
                    Shapes.CompoundShape remainingArea =
                        new Shapes.CompoundShape(new Shapes.SimpleShape[] { copiedFace.Area.Clone() });
                    bool additiveCut = candidate.additiveEndFaces.Contains(originalFace);
                    for (int cutIndex = 0; cutIndex < cutPieces.Count; ++cutIndex)
                    {
                        Shapes.CompoundShape cut =
                            new Shapes.CompoundShape(new Shapes.SimpleShape[] { cutPieces[cutIndex] });
                        remainingArea = additiveCut
                            ? Shapes.CompoundShape.Union(remainingArea, cut, localPrecision)
                            : Shapes.CompoundShape.Difference(remainingArea, cut, localPrecision);
                    }
                    // The trace prints -1 pieces when the Boolean result is null, which then
                    // aborts the build.
                    candidate.trace?.Invoke("local plane-plane remaining face=" +
                        (copiedFace.Surface?.GetType().Name ?? "null") +
                        " operation=" + (additiveCut ? "union" : "difference") +
                        " pieces=" + (remainingArea?.SimpleShapes.Length ?? -1));
                    if (remainingArea == null) return null;
                    // A fully consumed face is dropped and mapped to an empty list. If it is one
                    // of the four faces whose boundary the fillet later shares, that sharing
                    // rejects the empty list and the build fails.
                    if (remainingArea.Empty)
                    {
                        facesToSew.Remove(copiedFace);
                        replacementFacesByOriginal[originalFace] = new List<GeoObject.Face>();
                        continue;
                    }
                    List<GeoObject.Face> replacementFaces = new List<GeoObject.Face>();
                    // Old hole edges are reused only when exactly one piece remains. Reusing moves
                    // those edge objects onto the new face, which can be done for one face only,
                    // so several pieces each get freshly built hole edges.
                    bool reuseExistingHoleEdges = (remainingArea.SimpleShapes.Length == 1);
                    for (int pieceIndex = 0; pieceIndex < remainingArea.SimpleShapes.Length; ++pieceIndex)
                    {
                        GeoObject.Face replacement = IxviToCreateFaceFromRemainingCutShape(
                            copiedFace, remainingArea.SimpleShapes[pieceIndex], reuseExistingHoleEdges);
                        // Pieces that cannot be turned into faces are skipped. If none succeed,
                        // the face cannot be represented and the build returns null.
                        if (replacement == null) continue;
                        // Each piece keeps the attributes of the face it came from.
                        replacement.CopyAttributes(copiedFace);
                        replacementFaces.Add(replacement);
                    }
                    if (replacementFaces.Count == 0) return null;
                    facesToSew.Remove(copiedFace);
                    facesToSew.AddRange(replacementFaces);
                    replacementFacesByOriginal[originalFace] = replacementFaces;
                }

                // The fillet surface is the section arc swept along the straight offset p1 − p0
                // from the arc's start. For p0 = (0,0,0) and p1 = (0,0,5), the arc is swept 5
                // units along z.
                filletFace = GeoObject.Make3D.ExtrudeCurveToFace(candidate.sectionArc,
                    GeoObject.Line.TwoPoints(candidate.sectionArc.StartPoint,
                    candidate.sectionArc.StartPoint + (candidate.p1 - candidate.p0)));
                if (filletFace == null) return null;
                // A face that fails its consistency check is flipped once here. Its final
                // orientation is still decided by the boundary sharing below.
                if (!filletFace.CheckConsistency()) filletFace.ReverseOrientation();

                // Both flags are shared by the four calls, in the order primary, secondary, start,
                // finish. The first boundary may flip the fillet to fix its orientation; later
                // ones must already agree. Only the start and finish arcs may fall back to
                // replacing an edge chain. Any rejected boundary aborts the build.
                bool filletOrientationResolved = false;
                bool filletBoundarySharingStarted = false;
                if (!IxviToTryShareLocalFilletBoundaryArc(candidate.edge.PrimaryFace,
                    candidate.primaryTangentLine, "primary", false, ref candidate, localPrecision, replacementFacesByOriginal, filletFace,
                    ref filletOrientationResolved, ref filletBoundarySharingStarted) ||
                    !IxviToTryShareLocalFilletBoundaryArc(candidate.edge.SecondaryFace,
                    candidate.secondaryTangentLine, "secondary", false, ref candidate, localPrecision, replacementFacesByOriginal, filletFace,
                    ref filletOrientationResolved, ref filletBoundarySharingStarted) ||
                    !IxviToTryShareLocalFilletBoundaryArc(candidate.startEndFace,
                    candidate.sectionArc, "start", true, ref candidate, localPrecision, replacementFacesByOriginal, filletFace,
                    ref filletOrientationResolved, ref filletBoundarySharingStarted) ||
                    !IxviToTryShareLocalFilletBoundaryArc(candidate.finishEndFace,
                    candidate.sectionArcAtEnd, "finish", true, ref candidate, localPrecision, replacementFacesByOriginal, filletFace,
                    ref filletOrientationResolved, ref filletBoundarySharingStarted))
                    return null;

                // Runs after all four boundaries are shared, so the fillet's boundary pcurves on
                // its periodic surface are normalized together. A failure is traced and aborts.
                string periodicNormalizationFailureReason;
                if (!filletFace.IxviToNormalizePeriodicBoundaryPCurves(localPrecision,
                    out periodicNormalizationFailureReason))
                {
                    candidate.trace?.Invoke("local plane-plane periodic pcurve normalization failed: " +
                        periodicNormalizationFailureReason);
                    return null;
                }

                // The fillet is added last, and MakeShell is asked to assemble every face
                // collected so far.
                facesToSew.Add(filletFace);
                GeoObject.Shell candidateShell =
                    GeoObject.Shell.MakeShell(facesToSew.ToArray(), false);
                if (candidateShell == null) return null;
                // Each repair stage is traced under its own label, so a failed build shows how far
                // the open-edge count got.
                IxviToTraceLocalFilletRebuildShell("local plane-plane replace initial", candidateShell,
                    ref candidate);
                // Open-edge repair escalates, and each stage runs only while open edges remain.
                // First closed open edges are split at the vertices of neighbouring open edges, so
                // edges of matching length can be paired.
                if (candidateShell.OpenEdges.Length != 0)
                {
                    IxviToSplitOpenEdgesAtExistingBoundaryVertices(candidateShell, localPrecision);
                    IxviToTraceLocalFilletRebuildShell("local plane-plane replace split", candidateShell,
                        ref candidate);
                }
                if (candidateShell.OpenEdges.Length != 0)
                {
                    // Plain connection of open edges, followed by another split in case connecting
                    // exposed new closed open edges.
                    candidateShell.TryConnectOpenEdges();
                    IxviToTraceLocalFilletRebuildShell("local plane-plane replace connect", candidateShell,
                        ref candidate);
                    if (candidateShell.OpenEdges.Length != 0)
                    {
                        IxviToSplitOpenEdgesAtExistingBoundaryVertices(candidateShell, localPrecision);
                        IxviToTraceLocalFilletRebuildShell("local plane-plane replace resplit",
                            candidateShell, ref candidate);
                    }
                }
                if (candidateShell.OpenEdges.Length != 0)
                {
                    // Last resort for open edges: pairing with localPrecision as tolerance, then
                    // one more split and connect.
                    TryConnectOpenEdgePairsWithTolerance(candidateShell, localPrecision, true,
                        null, false, true, false);
                    IxviToTraceLocalFilletRebuildShell("local plane-plane replace tolerance", candidateShell,
                        ref candidate);
                    if (candidateShell.OpenEdges.Length != 0)
                    {
                        IxviToSplitOpenEdgesAtExistingBoundaryVertices(candidateShell, localPrecision);
                        candidateShell.TryConnectOpenEdges();
                        IxviToTraceLocalFilletRebuildShell("local plane-plane replace final-connect", candidateShell,
                            ref candidate);
                    }
                }
                // Vertex recalculation and outward orientation are applied only when the shell's
                // faces do not already pass the UMinus/VPlus consistency check.
                bool alreadyConsistent = IxviToShellHasConsistentUMinusVPlus(candidateShell);
                if (!alreadyConsistent)
                {
                    candidateShell.RecalcVertices();
                    candidateShell.AssertOutwardOrientation();
                }
                bool closedBeforeRepair = candidateShell.IsClosed;
                bool orientationBeforeRepair = candidateShell.CheckConsistency();
                // Orientation repair is tried only on a shell without open edges. Reversing faces
                // is attempted first, and a returned shell is taken as closed and consistent
                // without checking again.
                if (!orientationBeforeRepair &&
                    candidateShell.OpenEdges.Length == 0)
                {
                    GeoObject.Shell repairedSharedShell = TryReverseFacesForSharedOrientation(
                        candidateShell, !alreadyConsistent);
                    if (repairedSharedShell != null)
                    {
                        candidateShell = repairedSharedShell;
                        closedBeforeRepair = true;
                        orientationBeforeRepair = true;
                    }
                    else if (!alreadyConsistent)
                    {
                        // The general Repair is used only when the reversal gave nothing and the
                        // shell was not already consistent, and the closed and consistent flags
                        // are then read again.
                        candidateShell.Repair();
                        candidateShell.RecalcVertices();
                        candidateShell.AssertOutwardOrientation();
                        closedBeforeRepair = candidateShell.IsClosed;
                        orientationBeforeRepair = candidateShell.CheckConsistency();
                    }
                }
                // Only a shell with no open edges that is both closed and consistent is returned;
                // every other outcome falls through to null.
                if (candidateShell.OpenEdges.Length == 0 && closedBeforeRepair &&
                    orientationBeforeRepair)
                {
                    return candidateShell;
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Among the edges of endFace shared with supportFace, picks the one whose nearer endpoint
        /// is closest to oldCorner, using the | operator as point distance. It returns null if no
        /// edge is within localPrecision; for example, endpoints 2e-5 and 3.0 from the corner give
        /// 2e-5, which passes with localPrecision 1e-4.
        /// </summary>
        private static Edge IxviToFindPlanePlaneLocalFilletEndEdge(GeoObject.Face endFace,
            GeoObject.Face supportFace, GeoPoint oldCorner, double localPrecision)
        {
            if (endFace == null || supportFace == null) return null;
            Edge selectedEdge = null;
            double selectedDistance = double.MaxValue;
            foreach (Edge edge in endFace.AllEdges)
            {
                // Edges without a 3D curve cannot be measured and are skipped.
                if (edge?.Curve3D == null) continue;
                GeoObject.Face other = GetOtherFace(edge, endFace);
                if (!object.ReferenceEquals(other, supportFace)) continue;
                double endpointDistance = Math.Min(edge.Curve3D.StartPoint | oldCorner,
                    edge.Curve3D.EndPoint | oldCorner);
                if (endpointDistance < selectedDistance)
                {
                    selectedDistance = endpointDistance;
                    selectedEdge = edge;
                }
            }
            // The nearest edge is still rejected if even its closer endpoint lies farther than
            // localPrecision from the corner.
            return selectedDistance <= localPrecision ? selectedEdge : null;
        }

        /// <summary>
        /// Builds a copy of endFace whose corner at oldCorner is replaced by exactEndArc, running
        /// between primaryPoint and secondaryPoint. On success reason stays null; on failure it
        /// explains which step failed.
        /// </summary>
        private static bool IxviToTryBuildPlanePlaneExactEndFaceReplacement(GeoObject.Face endFace,
            GeoPoint oldCorner, GeoPoint primaryPoint, GeoPoint secondaryPoint, GeoObject.ICurve exactEndArc,
            out GeoObject.Face replacementFace, out string reason,
            ref IxviToPlanePlaneLocalFilletCandidate candidate, double localPrecision)
        {
            replacementFace = null;
            reason = null;
            // Both corner edges must be found: the one shared with the candidate edge's primary
            // face and the one shared with its secondary face.
            Edge primaryEdge = IxviToFindPlanePlaneLocalFilletEndEdge(endFace, candidate.edge.PrimaryFace,
                oldCorner, localPrecision);
            Edge secondaryEdge = IxviToFindPlanePlaneLocalFilletEndEdge(endFace, candidate.edge.SecondaryFace,
                oldCorner, localPrecision);
            if (primaryEdge == null || secondaryEdge == null)
            {
                reason = "end-face support boundary missing primary=" + (primaryEdge != null) +
                    " secondary=" + (secondaryEdge != null);
                return false;
            }

            Shapes.SimpleShape replacementArea;
            // The corner replacement works on a clone of the end face's area. Its own reason is
            // passed straight through when it fails.
            if (!IxviToTryReplaceFaceCornerAreaForOperation(endFace, endFace.Area.Clone(),
                primaryEdge, secondaryEdge, oldCorner, primaryPoint, secondaryPoint,
                exactEndArc, localPrecision, true, out replacementArea, out reason))
                return false;
            // The new face gets a cloned surface and keeps the original's attributes and outward
            // flag. InvalidateSecondaryData is then called so values derived from the old geometry
            // are not reused.
            replacementFace = GeoObject.Face.MakeFace(endFace.Surface.Clone(), replacementArea);
            if (replacementFace == null)
            {
                reason = "end-face construction failed";
                return false;
            }
            replacementFace.CopyAttributes(endFace);
            replacementFace.OrientedOutward = endFace.OrientedOutward;
            replacementFace.InvalidateSecondaryData();
            return true;
        }

        /// <summary>
        /// Repeats until a full pass makes no split. A pass looks for open edges that are closed
        /// loops, meaning one face and the same vertex at both ends. Such a loop is split at the
        /// vertices of other open, non-closed edges that lie on it. After a split the scan
        /// restarts, because OpenEdges has changed.
        /// </summary>
        internal static void IxviToSplitOpenEdgesAtExistingBoundaryVertices(GeoObject.Shell shell, double tolerance)
        {
            if (shell == null) return;
            bool splitApplied = true;
            while (splitApplied)
            {
                splitApplied = false;
                Edge[] openEdges = shell.OpenEdges;
                for (int edgeIndex = 0; edgeIndex < openEdges.Length; ++edgeIndex)
                {
                    Edge closedEdge = openEdges[edgeIndex];
                    if (closedEdge?.PrimaryFace == null || closedEdge.SecondaryFace != null ||
                        closedEdge.Curve3D == null || closedEdge.Vertex1 == null || closedEdge.Vertex2 == null ||
                        !object.ReferenceEquals(closedEdge.Vertex1, closedEdge.Vertex2)) continue;
                    // The search distance is ten times the tolerance, but at least 0.01. Tolerance
                    // 1e-4 gives 0.01, and tolerance 0.005 gives 0.05.
                    double maximumDistance = Math.Max(tolerance * 10.0, 0.01);
                    SortedList<double, Vertex> splitPoints = new SortedList<double, Vertex>();
                    for (int otherIndex = 0; otherIndex < openEdges.Length; ++otherIndex)
                    {
                        Edge other = openEdges[otherIndex];
                        if (other == null || object.ReferenceEquals(other, closedEdge) ||
                            other.PrimaryFace == null || other.Curve3D == null ||
                            other.Vertex1 == null || other.Vertex2 == null ||
                            object.ReferenceEquals(other.Vertex1, other.Vertex2)) continue;
                        double distance1 = closedEdge.Curve3D.DistanceTo(other.Vertex1.Position);
                        double distance2 = closedEdge.Curve3D.DistanceTo(other.Vertex2.Position);
                        // An edge is used only if both of its end vertices lie near the closed
                        // edge, so edges merely touching it at one end add no split points.
                        if (distance1 > maximumDistance || distance2 > maximumDistance) continue;
                        Vertex[] endVertices = new Vertex[] { other.Vertex1, other.Vertex2 };
                        for (int vertexIndex = 0; vertexIndex < endVertices.Length; ++vertexIndex)
                        {
                            double position = closedEdge.Curve3D.PositionOf(endVertices[vertexIndex].Position);
                            // Parameters too close to 0 or 1 coincide with the loop's existing
                            // vertex and are ignored, as are NaN and infinite results.
                            if (double.IsNaN(position) || double.IsInfinity(position) ||
                                position <= 1.0e-6 || position >= 0.999999) continue;
                            bool duplicate = false;
                            // Near-duplicates within 1e-6 are dropped. This also keeps
                            // SortedList.Add from throwing on an equal key when two edges share a
                            // vertex.
                            foreach (double existing in splitPoints.Keys)
                            {
                                if (Math.Abs(existing - position) < 1.0e-6)
                                {
                                    duplicate = true;
                                    break;
                                }
                            }
                            if (!duplicate) splitPoints.Add(position, endVertices[vertexIndex]);
                        }
                    }
                    // If the split throws, the edge is left as it was and the scan moves on. After
                    // a successful split the pass ends with splitApplied set, so a fresh pass
                    // begins.
                    if (splitPoints.Count >= 1)
                    {
                        try
                        {
                            closedEdge.Split(splitPoints, tolerance);
                            splitApplied = true;
                        }
                        catch (Exception)
                        {
                            continue;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Always asks for new hole edges, so the source face's hole edges are left untouched; the
        /// replace-merge builder calls this for every cut piece.
        /// </summary>
        internal static GeoObject.Face IxviToCreateFaceFromRemainingCutShapeForPreservingBuilder(
            GeoObject.Face sourceFace,
            Shapes.SimpleShape remainingShape)
        {
            return IxviToCreateFaceFromRemainingCutShape(sourceFace, remainingShape, false);
        }

        /// <summary>
        /// Rebuilds a face from a cut area while keeping the source face's holes. The holes of
        /// remainingShape are not read; only their count is compared with the source. The outline
        /// comes from remainingShape, and the hole curves come from sourceFace's hole edges.
        /// </summary>
        internal static GeoObject.Face IxviToCreateFaceFromRemainingCutShape(
            GeoObject.Face sourceFace,
            Shapes.SimpleShape remainingShape,
            bool reuseExistingHoleEdges)
        {
            if (sourceFace == null || remainingShape == null) return null;
            // With no holes, or a different number of holes after the cut, the face is made
            // directly from the shape on a cloned surface.
            if (sourceFace.HoleCount == 0 || remainingShape.NumHoles != sourceFace.HoleCount)
                return GeoObject.Face.MakeFace(sourceFace.Surface.Clone(), remainingShape);

            GeoObject.ISurface newSurface = sourceFace.Surface.Clone();
            // This face is used only to obtain outline edges. They are moved onto the empty
            // template face with ReplaceFace, and template is what is returned.
            GeoObject.Face outline = GeoObject.Face.MakeFace(newSurface, new Shapes.SimpleShape(remainingShape.Outline));
            if (outline == null) return null;
            GeoObject.Face template = GeoObject.Face.Construct();

            Edge[] templateOutlineEdges = outline.OutlineEdges;
            for (int i = 0; i < templateOutlineEdges.Length; ++i)
                templateOutlineEdges[i].ReplaceFace(outline, template);

            Edge[][] templateHoleEdges = new Edge[sourceFace.HoleCount][];
            // Reuse moves the source face's own hole edges onto the template, so any neighbour
            // sharing those edges now sees the template in place of sourceFace.
            if (reuseExistingHoleEdges)
            {
                for (int fi = 0; fi < sourceFace.HoleCount; ++fi)
                {
                    Edge[] oldHoleEdges = sourceFace.HoleEdges(fi);
                    templateHoleEdges[fi] = new Edge[oldHoleEdges.Length];
                    for (int ei = 0; ei < oldHoleEdges.Length; ++ei)
                    {
                        templateHoleEdges[fi][ei] = oldHoleEdges[ei];
                        templateHoleEdges[fi][ei].ReplaceFace(sourceFace, template);
                    }
                }
            }
            else
            {
                // Otherwise each hole edge is rebuilt on the new surface from a clone of its
                // pcurve on sourceFace. A missing pcurve or a failed edge returns null.
                for (int fi = 0; fi < sourceFace.HoleCount; ++fi)
                {
                    Edge[] oldHoleEdges = sourceFace.HoleEdges(fi);
                    templateHoleEdges[fi] = new Edge[oldHoleEdges.Length];
                    for (int ei = 0; ei < oldHoleEdges.Length; ++ei)
                    {
                        RalveLin.Curve2D.ICurve2D c2d = oldHoleEdges[ei].Curve2D(sourceFace);
                        if (c2d == null) return null;
                        templateHoleEdges[fi][ei] = Edge.MakeEdge(template, newSurface, c2d.Clone());
                        if (templateHoleEdges[fi][ei] == null) return null;
                    }
                }
            }

            template.Set(newSurface, templateOutlineEdges, templateHoleEdges, false, true);
            template.CopyAttributes(sourceFace);
            return template;
        }

        // Determines the current boundary parameter with the original exact curve
        // direction. Only this coordinate chooses forward/reversed; geometry still
        // comes from the caller's exact curve.
        private static bool IxviToTryArePreparedBoundaryPCurveExactForwards(GeoObject.Face preparedFace,
            Edge preparedEdge, GeoObject.ICurve exactBoundary, out bool forward,
            out double distance,
            double localPrecision)
        {
            // Succeeds only when the edge has a pcurve on the face, its direction can be resolved,
            // and the residual is finite and no larger than localPrecision. Otherwise the outputs
            // keep their defaults of forward and double.MaxValue.
            forward = true;
            distance = double.MaxValue;
            RalveLin.Curve2D.ICurve2D prepared = preparedEdge == null ? null : preparedEdge.Curve2D(preparedFace);
            return prepared != null && IxviToTryResolvePCurveForward(preparedFace, prepared,
                exactBoundary, out forward, out distance) &&
                double.IsFinite(distance) && distance <= localPrecision;
        }

        /// <summary>
        /// Makes exactBoundary the single shared edge between one replacement face of originalFace
        /// and the fillet face. The boundary is first placed on a replacement face, falling back to
        /// edge-chain replacement where allowed. It is then placed on the fillet, the two pcurve
        /// directions are compared, and the prepared edges are joined. The shared edge must run
        /// opposite ways on the two faces.
        /// </summary>
        private static bool IxviToTryShareLocalFilletBoundaryArc(GeoObject.Face originalFace,
            GeoObject.ICurve exactBoundary, string label,
            bool allowChainReplacement,
            ref IxviToPlanePlaneLocalFilletCandidate candidate,
            double localPrecision,
            Dictionary<GeoObject.Face, List<GeoObject.Face>> replacementFacesByOriginal,
            GeoObject.Face exactFilletFace,
            ref bool orientationResolved,
            ref bool sharingStarted)
        {
            // A missing or empty replacement list, including one emptied because the cut consumed
            // the whole face, rejects this boundary.
            List<GeoObject.Face> replacements;
            if (originalFace == null ||
                !replacementFacesByOriginal.TryGetValue(originalFace, out replacements) ||
                replacements == null || replacements.Count == 0)
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                    " rejected: missing replacement face");
                return false;
            }

            Edge replacementEdge;
            GeoObject.Face replacementFace;
            double replacementDistance;
            string replacementReason;
            bool replacementShared = IxviToSetBoundaryCurve(
                replacements, exactBoundary, originalFace.Surface, null,
                localPrecision, out replacementEdge, out replacementFace,
                out replacementDistance, out replacementReason);
            // Chain replacement is tried only for the end arcs. The first failure reason is kept
            // so the trace shows why the fallback was needed.
            if (!replacementShared && allowChainReplacement)
            {
                string originalReason = replacementReason;
                replacementShared = IxviToSetBoundaryCurveByReplacingChain(replacements, exactBoundary,
                    localPrecision, 2, 4,
                    out replacementEdge, out replacementFace, out replacementDistance, out replacementReason);
                if (replacementShared)
                    candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                        " chain replacement used after: " + originalReason);
            }
            if (!replacementShared)
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                    " replacement rejected: " + replacementReason);
                return false;
            }

            Edge filletEdge;
            GeoObject.Face filletOwner;
            double filletDistance;
            string filletReason;
            // The same exact curve is placed on the fillet face, whose only candidate face is
            // itself.
            if (!IxviToSetBoundaryCurve(new GeoObject.Face[] { exactFilletFace }, exactBoundary,
                exactFilletFace.Surface, null, localPrecision, out filletEdge, out filletOwner,
                out filletDistance, out filletReason))
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                    " fillet rejected: " + filletReason);
                return false;
            }

            bool replacementForwards;
            bool filletForwards;
            double replacementPCurveDistance;
            double filletPCurveDistance;
            // Both prepared pcurves must fit the exact curve within localPrecision before any
            // direction is trusted.
            if (!IxviToTryArePreparedBoundaryPCurveExactForwards(replacementFace, replacementEdge,
                exactBoundary, out replacementForwards, out replacementPCurveDistance, localPrecision) ||
                !IxviToTryArePreparedBoundaryPCurveExactForwards(filletOwner, filletEdge,
                exactBoundary, out filletForwards, out filletPCurveDistance, localPrecision))
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                    " rejected: could not resolve prepared pcurve orientation");
                return false;
            }

            // Flipping the fillet is allowed only while orientation is unresolved and nothing has
            // been shared. If replacement and fillet both run forward, the fillet is reversed, the
            // boundary is placed again and the directions are read again; the fillet's direction
            // must then differ.
            if (!orientationResolved)
            {
                if (sharingStarted)
                {
                    candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                        " rejected: fillet orientation was unresolved after sharing started");
                    return false;
                }
                if (replacementForwards == filletForwards)
                {
                    exactFilletFace.ReverseOrientation();
                    if (!IxviToSetBoundaryCurve(new GeoObject.Face[] { exactFilletFace }, exactBoundary,
                        exactFilletFace.Surface, null, localPrecision, out filletEdge, out filletOwner,
                        out filletDistance, out filletReason) ||
                        !IxviToTryArePreparedBoundaryPCurveExactForwards(filletOwner, filletEdge,
                        exactBoundary, out filletForwards, out filletPCurveDistance, localPrecision))
                    {
                        candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                            " rejected: fillet reorientation failed: " + filletReason);
                        return false;
                    }
                }
                if (replacementForwards == filletForwards)
                {
                    candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                        " rejected: fillet face has the same wire orientation after reorientation");
                    return false;
                }
                // Once resolved, the fillet is never flipped again. The later boundaries must
                // already run opposite to their replacements, or they are rejected.
                orientationResolved = true;
                candidate.trace?.Invoke("local plane-plane fillet orientation resolved at " + label +
                    " replacementForward=" + replacementForwards + " filletForward=" + filletForwards +
                    " replacementResidual=" + replacementPCurveDistance.ToString("G17") +
                    " filletResidual=" + filletPCurveDistance.ToString("G17"));
            }
            else if (replacementForwards == filletForwards)
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                    " rejected: later boundary has the same wire orientation");
                return false;
            }

            Edge sharedEdge;
            string shareReason;
            // Only after directions are settled are the prepared edges merged into one shared
            // edge; a refusal is traced with its reason.
            if (!IxviToSharePreparedExactBoundary(replacementFace, replacementEdge, filletOwner,
                filletEdge, exactBoundary, localPrecision, out sharedEdge, out shareReason))
            {
                candidate.trace?.Invoke("local plane-plane exact boundary " + label + " share rejected: " + shareReason);
                return false;
            }

            // Marked only after a successful share, so later boundaries can no longer fix the
            // orientation by flipping.
            sharingStarted = true;
            candidate.trace?.Invoke("local plane-plane exact boundary " + label +
                " shared replacementResidual=" + replacementDistance.ToString("G17") +
                " filletResidual=" + filletDistance.ToString("G17"));
            return true;
        }

        /// <summary>
        /// Rebuilds the rounded solid from the candidate's original faces rather than from a clone
        /// of the shell. Unchanged faces are cloned, cut faces are rebuilt piece by piece, and the
        /// extruded fillet is added without any boundary sharing. With preserveUnchangedTopology it
        /// first tries a direct MakeShell with repairs. In every other case it sews the faces and
        /// keeps the best valid result.
        /// </summary>
        private static GeoObject.Shell IxviToBuildLocalPlanePlaneReplaceMergeShell(bool preserveUnchangedTopology,
            ref IxviToPlanePlaneLocalFilletCandidate candidate)
        {
            GeoObject.Face exactFilletFace = GeoObject.Make3D.ExtrudeCurveToFace(candidate.sectionArc,
                GeoObject.Line.TwoPoints(candidate.sectionArc.StartPoint,
                candidate.sectionArc.StartPoint + (candidate.p1 - candidate.p0)));
            if (exactFilletFace == null) return null;

            List<GeoObject.Face> newFaces = new List<GeoObject.Face>();
            // Maps exist only in preserving mode; otherwise each unchanged face gets an
            // independent Clone.
            Dictionary<Edge, Edge> preservedEdgeMap =
                preserveUnchangedTopology
                    ? new Dictionary<Edge, Edge>()
                    : null;
            Dictionary<Vertex, Vertex> preservedVertexMap =
                preserveUnchangedTopology
                    ? new Dictionary<Vertex, Vertex>()
                    : null;
            for (int fi = 0; fi < candidate.originalFaces.Length; ++fi)
            {
                GeoObject.Face originalFace = candidate.originalFaces[fi];
                if (originalFace == null) continue;

                List<Shapes.SimpleShape> cutPieces;
                bool affected = candidate.cutsByFace.TryGetValue(originalFace, out cutPieces);
                if (!affected)
                {
                    // Cloning with shared maps keeps the edge and vertex identities
                    // shared between the unchanged faces.
                    GeoObject.Face unchanged = preserveUnchangedTopology
                        ? originalFace.Clone(preservedEdgeMap, preservedVertexMap)
                        : originalFace.Clone() as GeoObject.Face;
                    if (unchanged != null) newFaces.Add(unchanged);
                    continue;
                }

                // Same cut rule as the main builder, but using candidate.precision and always
                // starting from the original face's area. Exact end-face replacements are not used
                // here.
                Shapes.CompoundShape remaining =
                    new Shapes.CompoundShape(new Shapes.SimpleShape[] { originalFace.Area.Clone() });
                bool additiveCut = candidate.additiveEndFaces.Contains(originalFace);
                for (int ci = 0; ci < cutPieces.Count; ++ci)
                {
                    Shapes.CompoundShape cut =
                        new Shapes.CompoundShape(new Shapes.SimpleShape[] { cutPieces[ci] });
                    remaining = additiveCut
                        ? Shapes.CompoundShape.Union(remaining, cut, candidate.precision)
                        : Shapes.CompoundShape.Difference(remaining, cut, candidate.precision);
                }
                candidate.trace?.Invoke("local plane-plane sew remaining face=" +
                    (originalFace.Surface?.GetType().Name ?? "null") +
                    " operation=" + (additiveCut ? "union" : "difference") +
                    " pieces=" + (remaining?.SimpleShapes.Length ?? -1));
                if (remaining == null) return null;
                // A face consumed completely is simply left out; there is no boundary sharing here
                // to reject it.
                if (remaining.Empty) continue;

                for (int ri = 0; ri < remaining.SimpleShapes.Length; ++ri)
                {
                    GeoObject.Face piece = IxviToCreateFaceFromRemainingCutShapeForPreservingBuilder(
                        originalFace, remaining.SimpleShapes[ri]);
                    if (piece != null)
                    {
                        // A replacement remains the same source wall.
                        piece.CopyAttributes(originalFace);
                        newFaces.Add(piece);
                    }
                }
            }
            // The fillet is appended without being checked or flipped. Its orientation is left to
            // the shell repair or to sewing.
            newFaces.Add(exactFilletFace);

            // Same repair ladder as the main builder but shorter: connect, then tolerance pairing,
            // then orientation repair. A shell not accepted, or an exception, falls through to
            // sewing.
            if (preserveUnchangedTopology)
            {
                try
                {
                    GeoObject.Shell shell = GeoObject.Shell.MakeShell(newFaces.ToArray(), false);
                    if (shell != null)
                    {
                        IxviToTraceLocalFilletRebuildShell("local plane-plane sew(true) initial", shell, ref candidate);
                        if (shell.OpenEdges.Length != 0)
                        {
                            shell.TryConnectOpenEdges();
                            IxviToTraceLocalFilletRebuildShell("local plane-plane sew(true) connect", shell, ref candidate);
                        }
                        if (shell.OpenEdges.Length != 0)
                        {
                            // The tolerance here uses the same formula as the main builder's
                            // localPrecision: radius × 1e-5 with a floor of Precision.eps × 1000.
                            TryConnectOpenEdgePairsWithTolerance(shell,
                                Math.Max(candidate.radius * 1.0e-5, Precision.eps * 1000.0),
                                true, null, false, true, false);
                            IxviToTraceLocalFilletRebuildShell("local plane-plane sew(true) tolerance", shell, ref candidate);
                        }
                        bool alreadyConsistent = IxviToShellHasConsistentUMinusVPlus(shell);
                        if (!alreadyConsistent)
                        {
                            shell.RecalcVertices();
                            shell.AssertOutwardOrientation();
                        }
                        bool closedBeforeRepair = shell.IsClosed;
                        bool orientationBeforeRepair = shell.CheckConsistency();
                        if (!orientationBeforeRepair &&
                            shell.OpenEdges.Length == 0)
                        {
                            GeoObject.Shell reorientedShell =
                                TryReverseFacesForSharedOrientation(shell, !alreadyConsistent);
                            if (reorientedShell != null)
                            {
                                shell = reorientedShell;
                                closedBeforeRepair = true;
                                orientationBeforeRepair = true;
                            }
                            else if (!alreadyConsistent)
                            {
                                shell.Repair();
                                shell.RecalcVertices();
                                shell.AssertOutwardOrientation();
                                closedBeforeRepair = shell.IsClosed;
                                orientationBeforeRepair = shell.CheckConsistency();
                            }
                        }
                        if (shell.OpenEdges.Length == 0 && closedBeforeRepair &&
                            orientationBeforeRepair)
                            return shell;
                    }
                }
                catch (Exception)
                {
                }
            }

            // Reached when preserving is off, or when the preserved shell was not accepted. Sewing
            // may return several shells.
            GeoObject.Shell[] sewnShells =
                GeoObject.Make3D.SewFaces(newFaces.ToArray(),
                    Math.Max(candidate.radius * 1.0e-5, Precision.eps * 1000.0), false);
            if (sewnShells == null || sewnShells.Length == 0) return null;
            candidate.trace?.Invoke("local plane-plane sewn shells=" + sewnShells.Length +
                " preserve=" + preserveUnchangedTopology);
            GeoObject.Shell selected = null;
            // Among the sewn shells that have no open edges and are closed and consistent, the one
            // with the largest absolute volume wins. Shells of volume 120 and 80 select the 120
            // one; shells that throw are skipped.
            double selectedVolume = double.MinValue;
            for (int si = 0; si < sewnShells.Length; ++si)
            {
                GeoObject.Shell shell = sewnShells[si];
                if (shell == null) continue;
                IxviToTraceLocalFilletRebuildShell("local plane-plane sewn[" + si + "]", shell, ref candidate);
                try
                {
                    // Each sewn shell gets its vertices recalculated and outward orientation
                    // asserted before it is checked.
                    shell.RecalcVertices();
                    shell.AssertOutwardOrientation();
                    if (shell.OpenEdges.Length != 0 || !shell.IsClosed ||
                        !shell.CheckConsistency()) continue;
                    double volume = Math.Abs(shell.Volume(Precision.eps));
                    if (selected == null || volume > selectedVolume)
                    {
                        selected = shell;
                        selectedVolume = volume;
                    }
                }
                catch
                {
                }
            }
            // If no sewn shell qualifies, the fillet face is connected to the sewn pieces as a
            // last attempt.
            if (selected != null) return selected;

            GeoObject.Shell connectedFilletShell =
                TryConnectLocalFilletFace(sewnShells, exactFilletFace, candidate.precision);
            if (connectedFilletShell != null) return connectedFilletShell;
            return null;
        }

        /// <summary>
        /// Always returns false, so callers can reject with a single return. With tracing on it
        /// writes one line to standard error. Each type lookup has its own try, so one failing
        /// lookup only leaves "null" in its field, and the outer try keeps a failed write from
        /// escaping.
        /// </summary>
        private static bool IxviToRejectExistingChainAdaptiveSection(string reason, bool trace,
            Edge edge, GeoObject.Face commonFace, string diagnosticLabel)
        {
            if (trace)
            {
                try
                {
                    string edgeType = "null";
                    try
                    {
                        edgeType = edge?.Curve3D?.GetType().Name ?? "null";
                    }
                    catch
                    {
                    }
                    string commonType = "null";
                    try
                    {
                        commonType = commonFace?.Surface?.GetType().Name ?? "null";
                    }
                    catch
                    {
                    }
                    string otherType = "null";
                    try
                    {
                        otherType = GetOtherFace(edge, commonFace)?.Surface?.GetType().Name ?? "null";
                    }
                    catch
                    {
                    }
                    Console.Error.WriteLine("[RoundEdges existing-chain] adaptive section failed " +
                        diagnosticLabel + " reason=" + reason + " edgeType=" + edgeType +
                        " common=" + commonType + " other=" + otherType);
                }
                catch
                {
                }
            }
            return false;
        }

        /// <summary>
        /// Computes the cross product of the support surface's normal with the edge direction,
        /// where the direction is taken as the edge runs on support. This shortcut is used only for
        /// an edge between two distinct faces, one of which is support. A non-finite curve
        /// parameter or a zero vector falls back to TryGetInwardDirectionOnAnyFace.
        /// </summary>
        private static bool IxviToTryGetExistingChainInwardDirection(GeoObject.Face support,
            out GeoVector direction, Edge edge, GeoPoint point, GeoVector tangent)
        {
            direction = GeoVector.NullVector;
            if (!object.ReferenceEquals(edge.PrimaryFace, edge.SecondaryFace) &&
                (object.ReferenceEquals(edge.PrimaryFace, support) ||
                 object.ReferenceEquals(edge.SecondaryFace, support)))
            {
                double position = edge.Curve3D.PositionOf(point);
                if (double.IsFinite(position))
                {
                    GeoVector edgeDirection = edge.Curve3D.DirectionAt(position);
                    GeoVector normal = support.Surface.GetNormal(support.Surface.PositionOf(point));
                    direction = normal ^ ((edge.Forward(support) ? 1.0 : -1.0) * edgeDirection);
                    if (!direction.IsNullVector())
                    {
                        direction.Norm();
                        return true;
                    }
                }
            }
            return TryGetInwardDirectionOnAnyFace(support, edge, point, tangent, out direction);
        }

        /// <summary>
        /// A candidate is better if its distance is smaller by more than tieTolerance. Within the
        /// tie band the one nearer to preferred wins. With best distance 0.5 at 0.2 and a candidate
        /// of 0.5 at 0.45, preferring 0.5 picks the candidate; NaN or infinite distances never win.
        /// </summary>
        private static bool IxviToIsBetterPCurveProjection(double distance, double candidate,
            double bestDistance, double tieTolerance, double preferred, double bestPosition)
        {
            if (double.IsNaN(distance) || double.IsInfinity(distance)) return false;
            if (distance < bestDistance - tieTolerance) return true;
            return Math.Abs(distance - bestDistance) <= tieTolerance &&
                Math.Abs(candidate - preferred) < Math.Abs(bestPosition - preferred);
        }

        /// <summary>
        /// The parameter is passed through IxviToClamp with bounds 0 and 1, mapped through the
        /// pcurve and surface, and measured against point. The best values change only when the
        /// comparator prefers this sample. It returns false only if evaluation throws, leaving
        /// distance at double.MaxValue.
        /// </summary>
        private static bool IxviToTryEvaluatePCurveProjection(double candidate, out double distance,
            RalveLin.Curve2D.ICurve2D curve, GeoObject.Face face, GeoPoint point,
            double tieTolerance, double preferred,
            ref double bestDistance, ref double bestPosition, ref GeoPoint2D bestPointOnCurve)
        {
            distance = double.MaxValue;
            candidate = IxviToClamp(candidate, 0.0, 1.0);
            try
            {
                GeoPoint2D pointOnCurve = curve.PointAt(candidate);
                GeoPoint pointOnSurface = face.Surface.PointAt(pointOnCurve);
                distance = pointOnSurface | point;
                if (IxviToIsBetterPCurveProjection(distance, candidate, bestDistance, tieTolerance,
                    preferred, bestPosition))
                {
                    bestDistance = distance;
                    bestPosition = candidate;
                    bestPointOnCurve = pointOnCurve;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Projects targetPoint into the face's parameter space and shifts the result near nearUv
        /// with IxviToAdjustPeriodicNear. It accepts the result if it maps back within max(100 ×
        /// precision, 1000 × Precision.eps). After an exception targetUv holds the last assigned
        /// value, which is nearUv if PositionOf itself threw.
        /// </summary>
        private static bool IxviToTryProjectToFaceNear(GeoPoint targetPoint, GeoPoint2D nearUv,
            out GeoPoint2D targetUv, GeoObject.Face face, double precision)
        {
            targetUv = nearUv;
            try
            {
                targetUv = face.Surface.PositionOf(targetPoint);
                targetUv = IxviToAdjustPeriodicNear(face.Surface, nearUv, targetUv);
                double residual = face.Surface.PointAt(targetUv) | targetPoint;
                return residual <= Math.Max(precision * 100.0, Precision.eps * 1000.0);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Always returns null so callers can reject with a single return; the stderr line is
        /// written only when traceExistingChain is set, and a failing write is swallowed.
        /// </summary>
        private static GeoObject.Shell IxviToRejectExistingChainShell(string reason, bool traceExistingChain)
        {
            if (traceExistingChain)
            {
                try
                {
                    Console.Error.WriteLine("[RoundEdges existing-chain] reject: " + reason);
                }
                catch
                {
                }
            }
            return null;
        }
    }
}
