/*
 * Decides whether a split face should be rebuilt from the part of its region left after removing
 * its cut loops, and prepares the edge loops of result faces so they can be attached and oriented
 * consistently. The complement decision first applies environment-variable overrides, then
 * surface-type, outline-edge and signed-area gates, and for planar faces builds candidate faces
 * and classifies them against the other shell. The loop helpers check that edges may join a face,
 * put edges into connected order, and flip outlines to positive and holes to negative area. Hole
 * loops are reversed on trial and kept only if the count of badly oriented connections drops.
 * Reversal mutates the shared Edge arrays and the edges in place, so the face's cached area is
 * invalidated afterwards. The remaining helpers detect or remove original edges that share a
 * vertex pair, but not geometry, with intersection edges, and derive tolerances for matching
 * points on parameter curves.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using Wintellect.PowerCollections;
using RalveLin.Curve2D;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns true when faceToSplit should be replaced by its complement region. Loop keys are
        /// read as signed loop areas. Planar faces need allowPlanarEndFaceComplement and a material
        /// check against the other shell. Swept faces pass with only positive loops. Cylinders pass
        /// only with small positive loops, no shared outline edges and no contact with swept
        /// geometry. Every accepting path also requires that all outline edges are in
        /// availableFaceEdges.
        /// </summary>
        private bool IxviToShouldUseFaceComplementForUnion(
            RalveLin.GeoObject.Face faceToSplit,
            LoopCollection loops,
            double biggestArea,
            Set<Edge> availableFaceEdges,
            bool allowPlanarEndFaceComplement,
            bool unionHasGeneralSwept)
        {
            if (faceToSplit == null || loops == null || loops.Count == 0)
            {
                return false;
            }

            // A value of "1" or "true" in any letter case turns the complement off for all faces,
            // ahead of every other rule.
            string disableComplement = Environment.GetEnvironmentVariable("IXVITO_DISABLE_UNION_COMPLEMENT");
            if (disableComplement == "1" || string.Equals(disableComplement, "true", StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            // The force variable accepts "all", or a surface kind matching the face. Even a forced
            // face still needs its whole outline in availableFaceEdges. An unknown value falls
            // through to the normal checks.
            string forceComplement = Environment.GetEnvironmentVariable("IXVITO_FORCE_UNION_COMPLEMENT");
            if (!string.IsNullOrEmpty(forceComplement))
            {
                bool forceAll = string.Equals(forceComplement, "all", StringComparison.OrdinalIgnoreCase);
                bool forceCylinder = string.Equals(forceComplement, "cylinder", StringComparison.OrdinalIgnoreCase)
                    && faceToSplit.Surface is RalveLin.GeoObject.ICylinder;
                bool forceSwept = string.Equals(forceComplement, "swept", StringComparison.OrdinalIgnoreCase)
                    && faceToSplit.Surface is GeneralSweptCurve;
                bool forcePlane = string.Equals(forceComplement, "plane", StringComparison.OrdinalIgnoreCase)
                    && faceToSplit.Surface is RalveLin.GeoObject.PlaneSurface;
                if ((forceAll || forceCylinder || forceSwept || forcePlane) &&
                    availableFaceEdges != null &&
                    availableFaceEdges.ContainsAll(faceToSplit.OutlineEdges))
                {
                    return true;
                }
            }

            bool curvedSurface = faceToSplit.Surface is RalveLin.GeoObject.ICylinder ||
                                 faceToSplit.Surface is GeneralSweptCurve;
            bool planarSurface = faceToSplit.Surface is RalveLin.GeoObject.PlaneSurface;
            // Only cylindrical and swept surfaces qualify by default; planar faces qualify only
            // when the caller allows planar end faces.
            if (!curvedSurface && !(allowPlanarEndFaceComplement && planarSurface))
            {
                return false;
            }

            // Every outline edge of the face must be available, because the complement keeps the
            // original outline as its boundary.
            if (availableFaceEdges == null || !availableFaceEdges.ContainsAll(faceToSplit.OutlineEdges))
            {
                return false;
            }

            SimpleShape faceArea = null;
            // Computing the face area may throw on bad geometry; that face is simply not a
            // candidate.
            try
            {
                faceArea = faceToSplit.Area;
            }
            catch
            {
                return false;
            }
            if (faceArea == null || faceArea.Empty)
            {
                return false;
            }

            double faceAreaValue = Math.Abs(faceArea.Area);
            double biggestAreaValue = Math.Abs(biggestArea);
            // A degenerate face or a zero biggest loop area gives no meaningful comparison, so the
            // complement is refused.
            if (faceAreaValue <= Precision.eps || biggestAreaValue <= Precision.eps)
            {
                return false;
            }

            double positiveLoopArea = 0.0;
            double negativeLoopArea = 0.0;
            // Splits the signed loop areas into sums of positive and negative loops. For keys 2.0,
            // 3.0 and -1.0, positiveLoopArea is 5.0 and negativeLoopArea is 1.0. A key of exactly
            // 0.0 goes to the negative sum and adds nothing.
            foreach (double loopArea in loops.Keys)
            {
                if (loopArea > 0.0)
                {
                    positiveLoopArea += loopArea;
                }
                else
                {
                    negativeLoopArea += -loopArea;
                }
            }

            if (planarSurface)
            {
                // For planes, a loop that reuses an outline edge means the cut reaches the
                // boundary, so the region is not a simple "outline minus holes" shape.
                if (IxviToLoopsShareFaceOutlineEdges(faceToSplit, loops))
                {
                    return false;
                }
                if (!IxviToCanAttachComplementLoopEdges(faceToSplit, loops, includeOutline: true, rejectSharedOutlineEdges: false))
                {
                    return false;
                }
                // Every loop must be positively oriented: any negative loop area beyond eps
                // rejects the planar complement.
                if (biggestArea <= 0.0 ||
                    positiveLoopArea <= Precision.eps ||
                    negativeLoopArea > Precision.eps)
                {
                    return false;
                }
                return IxviToUnionPlanarLoopsBoundInteriorMaterial(faceToSplit, loops);
            }

            // This variable disables only the swept branch; cylinders are still evaluated below.
            string disableSwept = Environment.GetEnvironmentVariable("IXVITO_DISABLE_SWEPT_UNION_COMPLEMENT");
            if (faceToSplit.Surface is GeneralSweptCurve &&
                (disableSwept == "1" || string.Equals(disableSwept, "true", StringComparison.OrdinalIgnoreCase)))
            {
                return false;
            }
            // A swept face is accepted with only positive loops and attachable edges, without the
            // size limit that cylinders get.
            if (faceToSplit.Surface is GeneralSweptCurve &&
                biggestArea > 0.0 &&
                positiveLoopArea > Precision.eps &&
                negativeLoopArea <= Precision.eps &&
                IxviToCanAttachComplementLoopEdges(faceToSplit, loops, includeOutline: true, rejectSharedOutlineEdges: false))
            {
                return true;
            }

            // A cylinder adjacent to swept geometry, either anywhere in the union or through
            // another face of a loop edge, is excluded from the cylinder rule.
            bool cylindricalTouchesSwept = faceToSplit.Surface is RalveLin.GeoObject.ICylinder &&
                (unionHasGeneralSwept || IxviToLoopsTouchGeneralSweptCurve(loops, faceToSplit));
            // The loops together must cover less than 35% of the face. With a face area of 10.0, a
            // positive loop area of 3.0 passes (3.0 < 3.5) and 4.0 fails.
            if (!cylindricalTouchesSwept &&
                !IxviToLoopsShareFaceOutlineEdges(faceToSplit, loops) &&
                biggestArea > 0.0 &&
                positiveLoopArea > Precision.eps &&
                negativeLoopArea <= Precision.eps &&
                positiveLoopArea < faceAreaValue * 0.35 &&
                IxviToCanAttachComplementLoopEdges(faceToSplit, loops, includeOutline: true, rejectSharedOutlineEdges: false))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Checks whether a planar split face can be replaced by the source region minus its planar cut loops:
        /// every loop must lie inside the source outline and bound material inside the other shell, and the
        /// single remaining region must lie outside that shell.
        /// </summary>
        private bool IxviToUnionPlanarLoopsBoundInteriorMaterial(
            RalveLin.GeoObject.Face sourceFace,
            LoopCollection loops)
        {
            // Without the opposite shell there is nothing to classify candidate faces against, so
            // the test fails.
            RalveLin.GeoObject.Shell referenceShell = IxviToGetOtherUnionReferenceShell(sourceFace);
            if (referenceShell == null)
            {
                return false;
            }

            try
            {
                // Starts from a copy of the whole source region; each loop is subtracted from it
                // in turn.
                CompoundShape materialShape = new CompoundShape(new SimpleShape[] { sourceFace.Area.Clone() });
                ICurve2D[] sourceCurves = sourceFace.Get2DCurves(new List<Edge>(sourceFace.OutlineEdges));
                // Uses the larger of the global eps and this operation's precision for the 2D
                // shape difference.
                double precision = Math.Max(Precision.eps, this.precision);
                string ignored;
                foreach (KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>> pair in loops)
                {
                    // Each loop must be positive and carry its 2D curves. One bad loop rejects the
                    // whole complement.
                    if (pair.Key <= 0.0 || pair.Value.Second == null)
                    {
                        return false;
                    }
                    // The loop must lie within the source outline, whose absolute area is passed
                    // as the reference size.
                    if (!IxviToLoopIsInsideOrientedLoop(sourceCurves, Math.Abs(sourceFace.Area.Outline.Area), pair.Value.Second))
                    {
                        return false;
                    }

                    // Builds the loop's region from cloned curves, so the border does not use the
                    // loop's own curve objects.
                    Border border = Border.FromOrientedList(pair.Value.Second.Select(curve => curve.Clone()).ToArray());
                    if (border == null)
                    {
                        return false;
                    }

                    SimpleShape loopShape = new SimpleShape(border);
                    RalveLin.GeoObject.Face candidateFace = RalveLin.GeoObject.Face.MakeFace(
                        sourceFace.Surface.Clone(),
                        loopShape);
                    if (candidateFace == null)
                    {
                        return false;
                    }
                    // The face bounded by this loop must classify as inside the other shell; any
                    // other classification, including undecided, rejects.
                    if (IxviToClassifyFaceAgainstShell(candidateFace, referenceShell, out ignored) != IxviToBRepFaceSide.Inside)
                    {
                        return false;
                    }

                    // Removes the loop region from the remaining material. An empty result means
                    // the loops consumed the whole face.
                    materialShape = CompoundShape.Difference(
                        materialShape,
                        new CompoundShape(new SimpleShape[] { loopShape }),
                        precision);
                    if (materialShape == null || materialShape.Empty)
                    {
                        return false;
                    }
                }

                SimpleShape[] remaining = materialShape.SimpleShapes;
                // After all subtractions exactly one region must remain. Source minus two interior
                // holes gives one shape with two holes; a loop that cuts the region in two gives
                // two shapes and fails.
                if (remaining.Length != 1)
                {
                    return false;
                }

                RalveLin.GeoObject.Face complementFace = RalveLin.GeoObject.Face.MakeFace(
                    sourceFace.Surface.Clone(),
                    remaining[0]);
                // The remaining region must classify as outside the other shell. Together with the
                // inside loops, this confirms the loops bound material shared by the two shells.
                return complementFace != null &&
                    IxviToClassifyFaceAgainstShell(complementFace, referenceShell, out ignored) == IxviToBRepFaceSide.Outside;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true if any edge of any loop is also an outline edge of the face, compared by
        /// reference through the hash set.
        /// </summary>
        private static bool IxviToLoopsShareFaceOutlineEdges(
            RalveLin.GeoObject.Face faceToSplit,
            LoopCollection loops)
        {
            if (faceToSplit == null || loops == null)
            {
                return false;
            }

            HashSet<Edge> faceEdges = new HashSet<Edge>();
            // Enumerating the outline may throw; that case is reported as "no shared edge".
            try
            {
                foreach (Edge edge in faceToSplit.OutlineEdges)
                {
                    if (edge != null)
                    {
                        faceEdges.Add(edge);
                    }
                }
            }
            catch
            {
                return false;
            }

            // A face without outline edges cannot share any.
            if (faceEdges.Count == 0)
            {
                return false;
            }

            foreach (Pair<List<Edge>, ICurve2D[]> pair in loops.Values)
            {
                if (pair.First == null)
                {
                    continue;
                }

                foreach (Edge edge in pair.First)
                {
                    if (edge != null && faceEdges.Contains(edge))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns true if any loop edge also belongs to a face other than faceToSplit whose
        /// surface is a GeneralSweptCurve. Loops with a null edge list and null edges are skipped.
        /// </summary>
        private static bool IxviToLoopsTouchGeneralSweptCurve(LoopCollection loops, RalveLin.GeoObject.Face faceToSplit)
        {
            if (loops == null)
            {
                return false;
            }

            foreach (Pair<List<Edge>, ICurve2D[]> pair in loops.Values)
            {
                if (pair.First == null)
                {
                    continue;
                }

                foreach (Edge edge in pair.First)
                {
                    if (edge == null)
                    {
                        continue;
                    }

                    foreach (RalveLin.GeoObject.Face other in edge.Faces)
                    {
                        if (other != null && !object.ReferenceEquals(other, faceToSplit) && other.Surface is GeneralSweptCurve)
                        {
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns true only if every outline edge (when includeOutline is set) and every loop edge
        /// passes IxviToCanAttachEdgeToFace. With rejectSharedOutlineEdges set, a loop edge that is
        /// also an outline edge fails at once.
        /// </summary>
        private static bool IxviToCanAttachComplementLoopEdges(
            RalveLin.GeoObject.Face faceToSplit,
            LoopCollection loops,
            bool includeOutline,
            bool rejectSharedOutlineEdges)
        {
            if (faceToSplit == null || loops == null)
            {
                return false;
            }

            HashSet<Edge> faceOutlineEdges = null;
            if (includeOutline)
            {
                faceOutlineEdges = new HashSet<Edge>();
                // Outline edges are collected and checked in the same pass. The first failing edge
                // stops the check, so the set may stay partial.
                foreach (Edge edge in faceToSplit.OutlineEdges)
                {
                    faceOutlineEdges.Add(edge);
                    if (!IxviToCanAttachEdgeToFace(edge, faceToSplit))
                    {
                        return false;
                    }
                }
            }

            foreach (Pair<List<Edge>, ICurve2D[]> pair in loops.Values)
            {
                // The loops' edge lists are read without a null check, so each loop passed here
                // must carry one.
                foreach (Edge edge in pair.First)
                {
                    if (rejectSharedOutlineEdges && faceOutlineEdges != null && faceOutlineEdges.Contains(edge))
                    {
                        return false;
                    }
                    if (!IxviToCanAttachEdgeToFace(edge, faceToSplit))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Decides whether an edge can become part of faceToSplit. An edge already using the face
        /// is always accepted. Otherwise the count of its other faces decides: 0 or 1 faces pass, 2
        /// fail. A null edge is refused.
        /// </summary>
        private static bool IxviToCanAttachEdgeToFace(
            Edge edge,
            RalveLin.GeoObject.Face faceToSplit)
        {
            if (edge == null)
            {
                return false;
            }

            int referencedFaces = 0;
            foreach (RalveLin.GeoObject.Face edgeFace in edge.Faces)
            {
                if (ReferenceEquals(edgeFace, faceToSplit))
                {
                    return true;
                }

                referencedFaces++;
            }

            // An edge not yet used by this face may be attached only if it references fewer than two other faces.
            return referencedFaces < 2;
        }

        /// <summary>
        /// Validates a result face's outline and holes before they are attached to sourceFace. On
        /// failure, reason names the loop role and the first problem found. One set tracks edges
        /// across the outline and all holes, so an edge repeated in two loops is rejected as a
        /// duplicate.
        /// </summary>
        private static bool IxviToCanAttachResultFaceEdges(
            RalveLin.GeoObject.Face sourceFace,
            Edge[] outline,
            Edge[][] holes,
            out string reason)
        {
            reason = null;
            string localReason = null;
            HashSet<Edge> used = new HashSet<Edge>();

            // The local function reports its failure through localReason, which the callers copy
            // into reason before returning false.
            bool CheckEdge(Edge edge, string role)
            {
                if (edge == null)
                {
                    localReason = role + " null edge";
                    return false;
                }
                if (!used.Add(edge))
                {
                    localReason = role + " duplicate edge " + edge.GetHashCode().ToString();
                    return false;
                }
                if (!IxviToCanAttachEdgeToFace(edge, sourceFace))
                {
                    // Lists every face the rejected edge already references, to explain why
                    // attaching it would exceed two faces.
                    StringBuilder references = new StringBuilder();
                    foreach (RalveLin.GeoObject.Face face in edge.Faces)
                    {
                        if (references.Length > 0)
                        {
                            references.Append(",");
                        }
                        references.Append(IxviToDescribeBRepFace(face));
                    }
                    localReason = role + " cannot attach edge " + edge.GetHashCode().ToString() +
                        " faces=[" + references.ToString() + "]";
                    return false;
                }
                return true;
            }

            // A result face needs a non-empty outline. Holes are optional, but each hole that is
            // given must have edges.
            if (outline == null || outline.Length == 0)
            {
                reason = "empty outline";
                return false;
            }
            for (int i = 0; i < outline.Length; i++)
            {
                if (!CheckEdge(outline[i], "outline"))
                {
                    reason = localReason;
                    return false;
                }
            }
            if (holes != null)
            {
                for (int h = 0; h < holes.Length; h++)
                {
                    if (holes[h] == null || holes[h].Length == 0)
                    {
                        reason = "empty hole";
                        return false;
                    }
                    for (int i = 0; i < holes[h].Length; i++)
                    {
                        if (!CheckEdge(holes[h][i], "hole"))
                        {
                            reason = localReason;
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Ensures the edges form a connected loop, using the source face for the edge direction if given.
        /// </summary>
        private Edge[] IxviToOrderResultFaceLoop(
            Edge[] loop,
            RalveLin.GeoObject.Face sourceFace = null)
        {
            // Loops with fewer than three edges are returned unchanged without any ordering
            // attempt.
            if (loop == null || loop.Length < 3)
            {
                return loop;
            }

            if (sourceFace != null)
            {
                // Checks that each edge ends, as seen from the source face, at the vertex where
                // the next one starts, wrapping at the end. For three edges, the last check
                // compares loop[2].End with loop[0].Start.
                bool alreadyConnected = Enumerable.Range(0, loop.Length).All(i =>
                    ReferenceEquals(loop[i].EndVertex(sourceFace), loop[(i + 1) % loop.Length].StartVertex(sourceFace)));
                if (alreadyConnected)
                {
                    return loop;
                }
            }

            try
            {
                Edge[] ordered;
                bool[] orientation;
                // Returns the reordered array only when ordering succeeds; the computed
                // orientation flags are not used here.
                if (IxviToTryOrderOpenEdgeLoop(loop, out ordered, out orientation))
                {
                    return ordered;
                }
            }
            catch
            {
                // Keep the unordered loop instead of aborting.
            }

            return loop;
        }

        /// <summary>
        /// Ensures all loops in the array are properly ordered.
        /// </summary>
        private Edge[][] IxviToOrderResultFaceLoops(
            Edge[][] loops,
            RalveLin.GeoObject.Face sourceFace = null)
        {
            // Orders each loop independently into a new outer array; an empty or null outer array
            // is returned as is.
            if (loops == null || loops.Length == 0)
            {
                return loops;
            }

            Edge[][] ordered = new Edge[loops.Length][];
            for (int i = 0; i < loops.Length; i++)
            {
                ordered[i] = IxviToOrderResultFaceLoop(loops[i], sourceFace);
            }

            return ordered;
        }

        /// <summary>
        /// Makes the outline run with positive signed area and every hole with negative area on the
        /// face. First each loop's direction is checked with the surface periods, 0.0 standing for
        /// non-periodic. Then any loop with the wrong sign beyond eps is reversed. Loops whose area
        /// cannot be evaluated are left as they are.
        /// </summary>
        private static void IxviToNormalizeResultFaceLoops(
            RalveLin.GeoObject.Face face,
            Edge[] outline,
            Edge[][] holes)
        {
            if (face == null || face.Surface == null || outline == null || outline.Length == 0)
            {
                return;
            }

            try
            {
                double uPeriod = 0.0;
                double vPeriod = 0.0;
                // Period values are passed only for periodic directions, so loop-direction
                // checking can account for curves that cross the seam.
                if (face.Surface.IsUPeriodic)
                {
                    uPeriod = face.Surface.UPeriod;
                }
                if (face.Surface.IsVPeriodic)
                {
                    vPeriod = face.Surface.VPeriod;
                }

                RalveLin.GeoObject.Face.CheckOutlineDirection(face, outline, uPeriod, vPeriod, null);
                if (holes != null)
                {
                    for (int h = 0; h < holes.Length; h++)
                    {
                        if (holes[h] != null && holes[h].Length > 0)
                        {
                            RalveLin.GeoObject.Face.CheckOutlineDirection(face, holes[h], uPeriod, vPeriod, null);
                        }
                    }
                }

                double outlineArea;
                if (IxviToTryEvaluateLoopAreaOnFace(face, outline, out outlineArea) &&
                    outlineArea < -Precision.eps)
                {
                    IxviToReverseFaceLoop(face, outline);
                }

                if (holes != null)
                {
                    for (int h = 0; h < holes.Length; h++)
                    {
                        double holeArea;
                        if (holes[h] != null && holes[h].Length > 0 &&
                            IxviToTryEvaluateLoopAreaOnFace(face, holes[h], out holeArea) &&
                            holeArea > Precision.eps)
                        {
                            IxviToReverseFaceLoop(face, holes[h]);
                        }
                    }
                }

                // Drops the cached area after possible reversals and reads it again inside the
                // try, so a failure to recompute it is caught below.
                face.InvalidateArea();
                object normalizedArea = face.Area;
            }
            catch
            {
                // On any failure the cached area is still invalidated, so no stale area from
                // before a partial change survives.
                face.InvalidateArea();
            }
        }

        /// <summary>
        /// Returns the face on the other side of an edge by reference. Null means the edge has no
        /// other face or does not belong to the given face.
        /// </summary>
        private static RalveLin.GeoObject.Face IxviToOtherFace(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null)
            {
                return null;
            }

            if (ReferenceEquals(edge.PrimaryFace, face))
            {
                return edge.SecondaryFace;
            }

            if (ReferenceEquals(edge.SecondaryFace, face))
            {
                return edge.PrimaryFace;
            }

            return null;
        }

        /// <summary>
        /// Counts the edges of a loop that join another face without an oriented connection. Null
        /// edges, edges with no other face and edges whose check throws are not counted.
        /// </summary>
        private static int IxviToCountBadOrientedLoopConnections(
            RalveLin.GeoObject.Face face,
            Edge[] loop)
        {
            if (face == null || loop == null || loop.Length == 0)
            {
                return 0;
            }

            int bad = 0;
            for (int i = 0; i < loop.Length; i++)
            {
                Edge edge = loop[i];
                if (edge == null)
                {
                    continue;
                }

                RalveLin.GeoObject.Face otherFace = IxviToOtherFace(edge, face);
                if (otherFace == null)
                {
                    continue;
                }

                try
                {
                    if (!edge.IsOrientedConnection)
                    {
                        bad++;
                    }
                }
                catch
                {
                }
            }

            return bad;
        }

        /// <summary>
        /// Reverses each edge's direction with respect to the face and also reverses the array
        /// order, so the loop keeps running end to start. The caller's array is changed in place. A
        /// null edge or a reversal that throws is skipped for that edge only.
        /// </summary>
        private static void IxviToReverseFaceLoop(RalveLin.GeoObject.Face face, Edge[] loop)
        {
            if (face == null || loop == null || loop.Length == 0)
            {
                return;
            }

            for (int i = 0; i < loop.Length; i++)
            {
                try
                {
                    loop[i]?.Reverse(face);
                }
                catch
                {
                }
            }

            Array.Reverse(loop);
            try
            {
                face.InvalidateArea();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Like IxviToReverseFaceLoop but keeps the array order, reversing only each edge's
        /// direction on the face.
        /// </summary>
        private static void IxviToReverseFaceLoopCurvesOnly(RalveLin.GeoObject.Face face, Edge[] loop)
        {
            if (face == null || loop == null || loop.Length == 0)
            {
                return;
            }

            for (int i = 0; i < loop.Length; i++)
            {
                try
                {
                    loop[i]?.Reverse(face);
                }
                catch
                {
                }
            }

            try
            {
                face.InvalidateArea();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Repairs a result face by reversing each hole loop that has badly oriented connections.  If the reversed
        /// traversal is not better, the original loop is restored.
        /// </summary>
        private static void IxviToRepairResultHoleLoopOrientations(
            RalveLin.GeoObject.Face face,
            Edge[][] holes)
        {
            if (face == null || holes == null || holes.Length == 0)
            {
                return;
            }

            // Works per hole and counts only that hole's own bad connections. Holes already
            // without bad connections are not touched.
            for (int h = 0; h < holes.Length; h++)
            {
                Edge[] hole = holes[h];
                if (hole == null || hole.Length == 0)
                {
                    continue;
                }

                int before = IxviToCountBadOrientedLoopConnections(face, hole);
                if (before == 0)
                {
                    continue;
                }

                // Trial reversal. If it does not strictly reduce the bad count, reversing again
                // restores the array order and the edge directions are reversed a second time. For
                // example, 2 bad before and 2 after means the trial is undone.
                IxviToReverseFaceLoop(face, hole);
                int afterReverse = IxviToCountBadOrientedLoopConnections(face, hole);
                if (afterReverse >= before)
                {
                    IxviToReverseFaceLoop(face, hole);
                    afterReverse = IxviToCountBadOrientedLoopConnections(face, hole);
                }
                else
                {
                    try
                    {
                        // After a kept reversal the area is read again, so a recompute failure
                        // resets the cache instead of leaving it inconsistent.
                        object normalizedArea = face.Area;
                    }
                    catch
                    {
                        face.InvalidateArea();
                    }
                }

                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("Result repaired hole loop orientation face=" +
                        IxviToDescribeBRepFace(face) +
                        " hole=" + h.ToString() +
                        " badBefore=" + before.ToString() +
                        " badAfter=" + afterReverse.ToString());
                }
            }
        }

        /// <summary>
        /// Collects hole edge arrays by reference, so reversals made by the array overload act
        /// directly on the face's holes.
        /// </summary>
        private static void IxviToRepairResultHoleLoopOrientations(RalveLin.GeoObject.Face face)
        {
            if (face == null || face.HoleCount == 0)
            {
                return;
            }

            Edge[][] holes = new Edge[face.HoleCount][];
            for (int i = 0; i < holes.Length; i++)
            {
                holes[i] = face.GetHoleEdgesReference(i);
            }

            IxviToRepairResultHoleLoopOrientations(face, holes);
        }

        /// <summary>
        /// Greedy repair over a set of faces. Each hole is reversed on trial, and the change is
        /// kept only if the bad connection count over all faces strictly drops. The count spans all
        /// faces because a hole's edges are shared with neighbouring faces, whose connections also
        /// change.
        /// </summary>
        private static void IxviToRepairResultHoleLoopOrientations(
            System.Collections.Generic.IEnumerable<RalveLin.GeoObject.Face> faces)
        {
            if (faces == null)
            {
                return;
            }

            List<RalveLin.GeoObject.Face> allFaces = new List<RalveLin.GeoObject.Face>();
            List<RalveLin.GeoObject.Face> holeFaces = new List<RalveLin.GeoObject.Face>();
            foreach (RalveLin.GeoObject.Face face in faces)
            {
                // Faces that fail HasResultFaceTopology are left out of both the count and the
                // repair.
                if (face == null || !HasResultFaceTopology(face))
                {
                    continue;
                }
                allFaces.Add(face);
                if (face.HoleCount > 0)
                {
                    holeFaces.Add(face);
                }
            }
            if (allFaces.Count == 0 || holeFaces.Count == 0)
            {
                return;
            }

            // Nothing to do when the combined count is already zero.
            int bestBad = IxviToCountBadOrientedConnections(allFaces);
            if (bestBad == 0)
            {
                return;
            }

            foreach (RalveLin.GeoObject.Face face in holeFaces)
            {
                for (int h = 0; h < face.HoleCount; h++)
                {
                    Edge[] hole = face.GetHoleEdgesReference(h);
                    if (hole == null || hole.Length == 0)
                    {
                        continue;
                    }

                    // Each trial is compared with the best count so far, so improvements add up.
                    // For example 4 bad, then 1 after one hole, then 0 after another, which stops
                    // at once.
                    int before = bestBad;
                    IxviToReverseFaceLoop(face, hole);
                    int afterReverse = IxviToCountBadOrientedConnections(allFaces);
                    if (afterReverse < before)
                    {
                        bestBad = afterReverse;
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("Result repaired candidate hole orientation face=" +
                                IxviToDescribeBRepFace(face) +
                                " hole=" + h.ToString() +
                                " badBefore=" + before.ToString() +
                                " badAfter=" + afterReverse.ToString());
                        }
                        if (bestBad == 0)
                        {
                            return;
                        }
                        continue;
                    }

                    // No strict improvement: a second reversal undoes the trial, and the count is
                    // taken again only for the trace message.
                    IxviToReverseFaceLoop(face, hole);
                    int afterRestoreCheck = IxviToCountBadOrientedConnections(allFaces);
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("Result kept candidate hole orientation face=" +
                            IxviToDescribeBRepFace(face) +
                            " hole=" + h.ToString() +
                            " badBefore=" + before.ToString() +
                            " badTrial=" + afterReverse.ToString() +
                            " badReverted=" + afterRestoreCheck.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Repairs result faces by reversing the curves of one candidate hole loop at a time.  If the count of badly
        /// oriented connections over all faces does not drop, the original curves are restored.
        /// </summary>
        private static void IxviToRepairResultHoleLoopCurveOrientations(
            System.Collections.Generic.IEnumerable<RalveLin.GeoObject.Face> faces)
        {
            if (faces == null)
            {
                return;
            }

            List<RalveLin.GeoObject.Face> allFaces = new List<RalveLin.GeoObject.Face>();
            List<RalveLin.GeoObject.Face> holeFaces = new List<RalveLin.GeoObject.Face>();
            foreach (RalveLin.GeoObject.Face face in faces)
            {
                if (face == null || !HasResultFaceTopology(face))
                {
                    continue;
                }
                allFaces.Add(face);
                if (face.HoleCount > 0)
                {
                    holeFaces.Add(face);
                }
            }
            if (allFaces.Count == 0 || holeFaces.Count == 0)
            {
                return;
            }

            // Same greedy scheme as the hole-loop repair, but each trial flips only edge
            // directions and leaves the edge order as it is.
            int bestBad = IxviToCountBadOrientedConnections(allFaces);
            if (bestBad == 0)
            {
                return;
            }

            foreach (RalveLin.GeoObject.Face face in holeFaces)
            {
                for (int h = 0; h < face.HoleCount; h++)
                {
                    Edge[] hole = face.GetHoleEdgesReference(h);
                    if (hole == null || hole.Length == 0)
                    {
                        continue;
                    }

                    int before = bestBad;
                    IxviToReverseFaceLoopCurvesOnly(face, hole);
                    int afterReverse = IxviToCountBadOrientedConnections(allFaces);
                    if (afterReverse < before)
                    {
                        bestBad = afterReverse;
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("Result repaired candidate hole pcurve orientation face=" +
                                IxviToDescribeBRepFace(face) +
                                " hole=" + h.ToString() +
                                " badBefore=" + before.ToString() +
                                " badAfter=" + afterReverse.ToString());
                        }
                        if (bestBad == 0)
                        {
                            return;
                        }
                        continue;
                    }

                    // Undoes the trial by flipping the same curves back. The restored count is
                    // computed only when tracing needs it.
                    IxviToReverseFaceLoopCurvesOnly(face, hole);
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        int afterRestoreCheck = IxviToCountBadOrientedConnections(allFaces);
                        IxviToTraceBRepOperation("Result kept candidate hole pcurve orientation face=" +
                            IxviToDescribeBRepFace(face) +
                            " hole=" + h.ToString() +
                            " badBefore=" + before.ToString() +
                            " badTrial=" + afterReverse.ToString() +
                            " badReverted=" + afterRestoreCheck.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// True when both loops contain at least one common edge object; empty or null loops share
        /// nothing.
        /// </summary>
        private static bool IxviToLoopsShareEdge(Edge[] first, Edge[] second)
        {
            if (first == null || second == null || first.Length == 0 || second.Length == 0)
            {
                return false;
            }

            HashSet<Edge> firstEdges = new HashSet<Edge>(first);
            for (int i = 0; i < second.Length; i++)
            {
                if (second[i] != null && firstEdges.Contains(second[i]))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// True when both edges join the same two vertex objects, in either direction. Edge A–B
        /// matches B–A, and any missing vertex gives false.
        /// </summary>
        private static bool IxviToSameVertexPair(Edge first, Edge second)
        {
            if (first == null || second == null)
            {
                return false;
            }
            if (first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null)
            {
                return false;
            }
            return ReferenceEquals(first.Vertex1, second.Vertex1) && ReferenceEquals(first.Vertex2, second.Vertex2) ||
                ReferenceEquals(first.Vertex1, second.Vertex2) && ReferenceEquals(first.Vertex2, second.Vertex1);
        }

        /// <summary>
        /// Same test as IxviToSameVertexPair, but vertices are matched on the face within precision
        /// instead of by reference.
        /// </summary>
        private static bool IxviToSameVertexPairOnFace(Edge first, Edge second, RalveLin.GeoObject.Face face, double precision)
        {
            if (first == null || second == null)
            {
                return false;
            }
            if (first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null)
            {
                return false;
            }
            return IxviToSameVertexOnFace(first.Vertex1, second.Vertex1, face, precision) &&
                    IxviToSameVertexOnFace(first.Vertex2, second.Vertex2, face, precision) ||
                IxviToSameVertexOnFace(first.Vertex1, second.Vertex2, face, precision) &&
                    IxviToSameVertexOnFace(first.Vertex2, second.Vertex1, face, precision);
        }

        /// <summary>
        /// An edge counts as an intersection edge only when it has edgeInfo with isIntersection
        /// set.
        /// </summary>
        private static bool IxviToIsIntersectionEdge(Edge edge)
        {
            return edge != null && edge.edgeInfo != null && edge.edgeInfo.isIntersection;
        }

        private static bool IxviToEdgeReferencesFace(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null)
            {
                return false;
            }

            // An exception while enumerating faces is treated as "not referenced".
            try
            {
                foreach (RalveLin.GeoObject.Face edgeFace in edge.Faces)
                {
                    if (ReferenceEquals(edgeFace, face))
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        private static void IxviToAddLoopEdges(HashSet<Edge> target, Edge[] edges)
        {
            if (target == null || edges == null)
            {
                return;
            }

            for (int i = 0; i < edges.Length; i++)
            {
                if (edges[i] != null)
                {
                    target.Add(edges[i]);
                }
            }
        }

        /// <summary>
        /// Adds to target every edge that joins the same two vertex objects as edge, found through
        /// the edges of both end vertices. The edge itself matches, so it is added too. Failures at
        /// one vertex do not stop the search at the other.
        /// </summary>
        private static void IxviToAddVertexPairEdges(HashSet<Edge> target, Edge edge)
        {
            if (target == null || edge == null)
            {
                return;
            }

            try
            {
                if (edge.Vertex1 != null)
                {
                    foreach (Edge candidate in edge.Vertex1.AllEdges)
                    {
                        if (candidate != null && IxviToSameVertexPair(edge, candidate))
                        {
                            target.Add(candidate);
                        }
                    }
                }
            }
            catch
            {
            }

            try
            {
                if (edge.Vertex2 != null)
                {
                    foreach (Edge candidate in edge.Vertex2.AllEdges)
                    {
                        if (candidate != null && IxviToSameVertexPair(edge, candidate))
                        {
                            target.Add(candidate);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Detects a cycle that would be ambiguous on the face, and describes the conflict in
        /// reason. A conflict is two edges on the face with the same vertex pair but different
        /// geometry where either both are in the cycle, or the cycle edge is an original edge and
        /// the other is an intersection edge.
        /// </summary>
        private static bool IxviToCycleHasConflictingVertexPairEdges(
            RalveLin.GeoObject.Face face,
            IEnumerable<Edge> cycleEdges,
            IEnumerable<Edge> contextEdges,
            double precision,
            out string reason)
        {
            reason = null;
            if (cycleEdges == null)
            {
                return false;
            }

            Edge[] cycle = cycleEdges.Where(edge => edge != null).ToArray();
            if (cycle.Length == 0)
            {
                return false;
            }

            HashSet<Edge> cycleSet = new HashSet<Edge>(cycle);
            HashSet<Edge> context = new HashSet<Edge>();
            if (contextEdges != null)
            {
                foreach (Edge edge in contextEdges)
                {
                    if (edge != null)
                    {
                        context.Add(edge);
                    }
                }
            }
            // Widens the context with all edges sharing a vertex pair with a cycle edge, so
            // competing edges outside contextEdges are found as well.
            foreach (Edge edge in cycle)
            {
                context.Add(edge);
                IxviToAddVertexPairEdges(context, edge);
            }

            for (int i = 0; i < cycle.Length; i++)
            {
                Edge cycleEdge = cycle[i];
                bool cycleIsIntersection = IxviToIsIntersectionEdge(cycleEdge);
                foreach (Edge other in context)
                {
                    // Only pairs with matching vertices on the face, with both edges on the face,
                    // are compared.
                    if (other == null || ReferenceEquals(other, cycleEdge) ||
                        !IxviToSameVertexPairOnFace(cycleEdge, other, face, precision) ||
                        !IxviToEdgeReferencesFace(cycleEdge, face) ||
                        !IxviToEdgeReferencesFace(other, face))
                    {
                        continue;
                    }

                    bool sameGeometry = false;
                    try
                    {
                        // If the geometry comparison throws, the edges are treated as different,
                        // which can report a conflict.
                        sameGeometry = SameEdge(cycleEdge, other, precision);
                    }
                    catch
                    {
                    }
                    if (sameGeometry)
                    {
                        continue;
                    }

                    bool otherIsIntersection = IxviToIsIntersectionEdge(other);
                    if (cycleSet.Contains(other))
                    {
                        reason = "same vertex pair with different geometry in cycle edge=" +
                            IxviToDescribeBRepEdge(cycleEdge, face) + " other=" +
                            IxviToDescribeBRepEdge(other, face);
                        return true;
                    }

                    // A cycle intersection edge competing with an original edge is not a conflict,
                    // nor are two intersection edges outside the cycle.
                    if (!cycleIsIntersection && otherIsIntersection)
                    {
                        reason = "original edge competes with intersection edge edge=" +
                            IxviToDescribeBRepEdge(cycleEdge, face) + " other=" +
                            IxviToDescribeBRepEdge(other, face);
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Removes from edges every original (non-intersection) edge that shares its vertex pair on
        /// the face with an intersection edge of different geometry. Returns whether anything was
        /// removed, and mutates the caller's set.
        /// </summary>
        private static bool IxviToRemoveOriginalEdgesCompetingWithIntersections(
            Set<Edge> edges,
            RalveLin.GeoObject.Face face,
            IEnumerable<Edge> contextEdges,
            double precision)
        {
            if (edges == null || edges.Count == 0)
            {
                return false;
            }

            HashSet<Edge> context = new HashSet<Edge>();
            if (contextEdges != null)
            {
                foreach (Edge edge in contextEdges)
                {
                    if (edge != null)
                    {
                        context.Add(edge);
                    }
                }
            }
            foreach (Edge edge in edges)
            {
                if (edge != null)
                {
                    context.Add(edge);
                    IxviToAddVertexPairEdges(context, edge);
                }
            }

            // Removals are collected first and applied after the loop, so the set is not changed
            // while it is being enumerated.
            List<Edge> removed = new List<Edge>();
            foreach (Edge edge in edges)
            {
                if (edge == null || IxviToIsIntersectionEdge(edge))
                {
                    continue;
                }

                foreach (Edge other in context)
                {
                    if (other == null || ReferenceEquals(other, edge) || !IxviToIsIntersectionEdge(other) ||
                        !IxviToSameVertexPairOnFace(edge, other, face, precision) ||
                        !IxviToEdgeReferencesFace(edge, face) ||
                        !IxviToEdgeReferencesFace(other, face))
                    {
                        continue;
                    }

                    bool sameGeometry = false;
                    try
                    {
                        sameGeometry = SameEdge(edge, other, precision);
                    }
                    catch
                    {
                    }
                    if (sameGeometry)
                    {
                        continue;
                    }

                    removed.Add(edge);
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("TouchingComplement remove original edge hidden by intersection face=" +
                            IxviToDescribeBRepFace(face) + " edge=" + IxviToDescribeBRepEdge(edge, face) +
                            " intersection=" + IxviToDescribeBRepEdge(other, face));
                    }
                    // One competing intersection edge is enough; further matches for the same edge
                    // are not searched.
                    break;
                }
            }

            for (int i = 0; i < removed.Count; i++)
            {
                edges.Remove(removed[i]);
            }
            return removed.Count > 0;
        }

        /// <summary>
        /// Both tolerances start at the larger of precision and ten times eps. They then grow with
        /// the size of the face, as size × 1e-9 of the parameter domain for uv and of the model
        /// extent for the model tolerance. For example, precision 1e-6 and an extent size of 1e4
        /// give a model tolerance of 1e-5.
        /// </summary>
        private static void IxviToGetPcurveCoincidenceTolerances(
            RalveLin.GeoObject.Face face,
            double precision,
            out double uvTolerance,
            out double modelTolerance)
        {
            uvTolerance = Math.Max(precision, Precision.eps * 10.0);
            modelTolerance = Math.Max(precision, Precision.eps * 10.0);
            if (face == null)
            {
                return;
            }

            try
            {
                // Failures reading the domain or the extent keep the base tolerance for that
                // value.
                BoundingRect domain = face.Domain;
                if (!domain.IsEmpty())
                {
                    uvTolerance = Math.Max(uvTolerance, domain.Size * 1.0e-9);
                }
            }
            catch
            {
            }

            try
            {
                BoundingCube extent = face.GetExtent(0.0);
                if (!extent.IsEmpty)
                {
                    modelTolerance = Math.Max(modelTolerance, extent.Size * 1.0e-9);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Finds the parameter on reference closest to point and accepts it only when the point
        /// lies on that curve within uvTolerance. It then checks again by evaluating the curve, and
        /// requires the two matching surface points to be within modelTolerance. referenceParameter
        /// stays NaN when the first search fails.
        /// </summary>
        private static bool IxviToTryProjectPcurvePoint(
            RalveLin.GeoObject.Face face,
            ICurve2D reference,
            GeoPoint2D point,
            double uvTolerance,
            double modelTolerance,
            out double referenceParameter)
        {
            referenceParameter = double.NaN;
            if (face == null || face.Surface == null || reference == null)
            {
                return false;
            }

            double distance;
            // Rejects a failed search as well as a NaN or infinite parameter or distance, before
            // any evaluation.
            if (!RalveLin.GeoObject.BRepSectionPaveBuilder.TryCurve2DClosestParameter(
                    reference,
                    point,
                    out referenceParameter,
                    out distance) ||
                double.IsNaN(referenceParameter) ||
                double.IsInfinity(referenceParameter) ||
                double.IsNaN(distance) ||
                double.IsInfinity(distance) ||
                distance > uvTolerance)
            {
                return false;
            }

            try
            {
                GeoPoint2D referencePoint = reference.PointAt(referenceParameter);
                // The closest-point search is confirmed by evaluating the curve at the found
                // parameter and comparing with the point.
                if ((referencePoint | point) > uvTolerance)
                {
                    return false;
                }

                // Points close in parameter space must also map to nearby model points; if they
                // map apart, the match is refused.
                GeoPoint referenceModel = face.Surface.PointAt(referencePoint);
                GeoPoint pointModel = face.Surface.PointAt(point);
                if ((referenceModel | pointModel) > modelTolerance)
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }

            return true;
        }
    }
}
