/*
 * Chamfer helpers for a boolean-operation class. They choose which split shell to keep, subtract a
 * removed wedge from a shell with a closed-volume difference, rebuild a shell directly when the
 * wedge's faces lie on source faces, and build conical chamfer faces along a circular edge between
 * a plane and a cylinder. The chooser, the subtraction and the rebuild all take a point inside the
 * removed wedge and call Contains on it to tell the removed piece from the kept one. The
 * subtraction and the rebuild accept a shell only if it is closed, consistent and passes face-loop
 * validation, and its volume equals source volume minus wedge volume within a tolerance. The cone
 * builder calls TryGetCircularChamferEdgeGeometry for the edge circle, then
 * TryGetCylinderChamferCapOffset for the cap radius and a probe point. Most geometry calls are
 * wrapped so that exceptions become a null or false result.
 */
using System.Collections.Generic;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Collects the non-null shells from both arrays and prefers the ones that do not contain
        /// the removed-wedge point, taking the largest volume among them. If no shell qualifies, it
        /// takes the largest bounding extent among all candidates. It returns null only when both
        /// arrays are null, empty or hold only nulls.
        /// </summary>
        private static RalveLin.GeoObject.Shell ChooseChamferResult(RalveLin.GeoObject.Shell[] upper, RalveLin.GeoObject.Shell[] lower, GeoPoint pointInRemovedWedge)
        {
            List<RalveLin.GeoObject.Shell> candidates = new List<RalveLin.GeoObject.Shell>();
            // Tracing is opt-in through the IXVITO_TRACE_CHAMFER environment variable, set to
            // "1" or "true" in any case. If reading the variable fails, tracing stays off.
            bool traceChamfer = false;
            try
            {
                string traceRaw = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_CHAMFER");
                traceChamfer = traceRaw == "1" || string.Equals(traceRaw, "true", System.StringComparison.OrdinalIgnoreCase);
            }
            catch { }
            if (upper != null)
            {
                for (int i = 0; i < upper.Length; ++i)
                {
                    if (upper[i] != null) candidates.Add(upper[i]);
                }
            }
            if (lower != null)
            {
                for (int i = 0; i < lower.Length; ++i)
                {
                    if (lower[i] != null) candidates.Add(lower[i]);
                }
            }
            if (candidates.Count == 0) return null;

            // In the trace output, a failed Contains reports false and a failed Volume reports
            // NaN, so each candidate still prints a line.
            if (traceChamfer)
            {
                for (int i = 0; i < candidates.Count; ++i)
                {
                    bool containsRemoved = false;
                    double volume = double.NaN;
                    try { containsRemoved = candidates[i].Contains(pointInRemovedWedge); } catch { }
                    try { volume = System.Math.Abs(candidates[i].Volume(1e-6)); } catch { }
                    try
                    {
                        System.Console.Error.WriteLine("[Chamfer choice] candidate=" + i
                            + " containsRemoved=" + containsRemoved
                            + " volume=" + volume.ToString("G17", System.Globalization.CultureInfo.InvariantCulture)
                            + " faces=" + candidates[i].Faces.Length
                            + " extent=" + candidates[i].GetExtent(0.0).ToString());
                    }
                    catch { }
                }
            }

            // A candidate whose Contains call throws is left out of the keep set, but it can still
            // win in the extent fallback below.
            List<RalveLin.GeoObject.Shell> keepCandidates = new List<RalveLin.GeoObject.Shell>();
            for (int i = 0; i < candidates.Count; ++i)
            {
                try
                {
                    if (!candidates[i].Contains(pointInRemovedWedge))
                        keepCandidates.Add(candidates[i]);
                }
                catch { }
            }

            if (keepCandidates.Count > 0)
            {
                RalveLin.GeoObject.Shell best = null;
                double bestVolume = double.MinValue;
                double bestExtent = double.MinValue;
                // A volume must beat the current best by more than Precision.eps to replace it.
                // Volumes within eps of each other are decided by extent size. For example,
                // volumes 10 and 10 + eps/2 count as equal, and the larger extent wins. A
                // candidate whose Volume throws keeps double.MinValue and loses to any measured
                // candidate, but the first candidate is always taken because best starts as null.
                for (int i = 0; i < keepCandidates.Count; ++i)
                {
                    RalveLin.GeoObject.Shell candidate = keepCandidates[i];
                    double volume = double.MinValue;
                    double extent = double.MinValue;
                    // The volume precision is max(eps*1000, 1e-6), the same value the
                    // exact-subtraction path uses.
                    try { volume = System.Math.Abs(candidate.Volume(System.Math.Max(Precision.eps * 1000, 1e-6))); } catch { }
                    try { extent = candidate.GetExtent(0.0).Size; } catch { }
                    if (best == null || volume > bestVolume + Precision.eps ||
                        (System.Math.Abs(volume - bestVolume) <= Precision.eps && extent > bestExtent))
                    {
                        best = candidate;
                        bestVolume = volume;
                        bestExtent = extent;
                    }
                }
                if (best != null)
                {
                    // Orientation is corrected if possible; if that throws, the shell is returned
                    // unchanged.
                    try { best.AssertOutwardOrientation(); } catch { }
                    return best;
                }
            }

            // This fallback is reached when every candidate contains the wedge point or its
            // Contains call threw. Starting from candidates[0] keeps the result non-null even if
            // every GetExtent call throws.
            RalveLin.GeoObject.Shell result = candidates[0];
            double largestExtent = double.MinValue;
            for (int i = 0; i < candidates.Count; ++i)
            {
                try
                {
                    double extent = candidates[i].GetExtent(0.0).Size;
                    if (extent > largestExtent)
                    {
                        largestExtent = extent;
                        result = candidates[i];
                    }
                }
                catch { }
            }
            try { result.AssertOutwardOrientation(); } catch { }
            return result;
        }

        /// <summary>
        /// Subtracts the removed wedge from the source shell with a closed-volume difference,
        /// trying both orientations of the wedge. Only a closed, consistent, valid result whose
        /// volume matches source minus wedge is accepted.
        /// </summary>
        private static RalveLin.GeoObject.Shell TrySubtractExactChamferWedgeForIxviTo(RalveLin.GeoObject.Shell source, RalveLin.GeoObject.Shell splitCandidate, GeoPoint pointInRemovedWedge)
        {
            if (source == null || splitCandidate == null) return null;

            bool traceChamfer = false;
            try
            {
                string traceRaw = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_CHAMFER");
                traceChamfer = traceRaw == "1" || string.Equals(traceRaw, "true", System.StringComparison.OrdinalIgnoreCase);
            }
            catch { }

            try
            {
                // The split candidate must be the wedge piece, so it has to contain the wedge
                // point. If it does not, or if Contains throws, this path does not apply.
                if (!splitCandidate.Contains(pointInRemovedWedge))
                    return null;
            }
            catch
            {
                return null;
            }

            double volumePrecision = System.Math.Max(Precision.eps * 1000.0, 1e-6);
            double sourceVolume;
            double cutVolume;
            try
            {
                sourceVolume = System.Math.Abs(source.Volume(volumePrecision));
                cutVolume = System.Math.Abs(splitCandidate.Volume(volumePrecision));
            }
            catch
            {
                return null;
            }
            // The negated comparisons also reject NaN volumes. The wedge must be smaller than the
            // source by more than eps. For example, a source of 100 with a cut of 100 is rejected
            // before any boolean work is done.
            if (!(sourceVolume > Precision.eps) || !(cutVolume > Precision.eps) || cutVolume >= sourceVolume - Precision.eps)
                return null;

            // Pass 0 subtracts the cut shell with its outward orientation and pass 1 subtracts it
            // reversed. An exception anywhere in a pass only moves on to the next pass, and null
            // is returned after both.
            for (int reverseCut = 0; reverseCut < 2; ++reverseCut)
            {
                try
                {
                    RalveLin.GeoObject.Shell sourceClone = source.Clone() as RalveLin.GeoObject.Shell;
                    RalveLin.GeoObject.Shell cutClone = splitCandidate.Clone() as RalveLin.GeoObject.Shell;
                    // The boolean operation runs on these clones. If either Clone does not cast to
                    // Shell, the pass is skipped.
                    if (sourceClone == null || cutClone == null) continue;
                    try { sourceClone.AssertOutwardOrientation(); } catch { }
                    try { cutClone.AssertOutwardOrientation(); } catch { }

                    if (reverseCut != 0)
                        cutClone.ReverseOrientation();

                    // The operation is a difference under the ClosedVolume contract, with an empty
                    // edge-to-face-pair dictionary as its third argument.
                    BRepOperation op = new BRepOperation(
                        sourceClone,
                        cutClone,
                        new Dictionary<Edge, System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>>(),
                        Operation.difference,
                        OperandContract.ClosedVolume);
                    RalveLin.GeoObject.Shell[] results = op.Result();
                    if (traceChamfer)
                    {
                        try
                        {
                            System.Console.Error.WriteLine("[Chamfer exact remainder] reverse=" + reverseCut
                                + " results=" + (results == null ? "null" : results.Length.ToString()));
                        }
                        catch { }
                    }
                    if (results == null || results.Length == 0) continue;

                    RalveLin.GeoObject.Shell best = null;
                    double bestVolume = double.MinValue;
                    for (int r = 0; r < results.Length; ++r)
                    {
                        RalveLin.GeoObject.Shell candidate = results[r];
                        // Results with open edges or failing the consistency check are skipped
                        // before any volume work.
                        if (candidate == null || candidate.OpenEdges.Length != 0) continue;
                        if (!candidate.CheckConsistency()) continue;

                        double volume;
                        try { volume = System.Math.Abs(candidate.Volume(volumePrecision)); }
                        catch { continue; }

                        double expectedVolume = sourceVolume - cutVolume;
                        if (traceChamfer)
                        {
                            try
                            {
                                System.Console.Error.WriteLine("[Chamfer exact remainder] candidate=" + r
                                    + " faces=" + candidate.Faces.Length
                                    + " open=" + candidate.OpenEdges.Length
                                    + " consistent=" + candidate.CheckConsistency()
                                    + " volume=" + volume.ToString("G17", System.Globalization.CultureInfo.InvariantCulture)
                                    + " expected=" + expectedVolume.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                            }
                            catch { }
                        }
                        // The tolerance is the larger of one millionth of the source volume and
                        // volumePrecision cubed times 1000. With volumePrecision 1e-6 the second
                        // term is 1e-15, so for a source of 1000 the tolerance is 1e-3 and the
                        // relative term dominates.
                        double relativeMismatch = System.Math.Max(sourceVolume * 1e-6, volumePrecision * volumePrecision * volumePrecision * 1000.0);
                        if (System.Math.Abs(volume - expectedVolume) > relativeMismatch)
                            continue;
                        // Face loops are validated at max(volumePrecision, eps*10000), which is a
                        // looser tolerance than the volume precision whenever eps*10000 is larger.
                        if (!RalveLin.GeoObject.BRepFaceLoopValidator.ValidateShell(candidate, System.Math.Max(volumePrecision, Precision.eps * 10000.0), out var exactValidationReport))
                            continue;

                        // Among the results that pass every check, the one with the largest volume
                        // is kept.
                        if (best == null || volume > bestVolume)
                        {
                            best = candidate;
                            bestVolume = volume;
                        }
                    }

                    if (best != null)
                    {
                        try { best.AssertOutwardOrientation(); } catch { }
                        // The returned shell takes over the source shell's attributes.
                        best.CopyAttributes(source);
                        return best;
                    }
                }
                catch
                {
                    // try the other cut-shell orientation
                }
            }

            return null;
        }


        /// <summary>
        /// Rebuilds the kept shell without a boolean operation when the wedge's faces lie on source
        /// faces. For each wedge face sharing geometry with a source face, the overlap is recorded
        /// as consumed area of that source face. Exactly one wedge face must match no source face,
        /// and that face becomes the new chamfer face with reversed orientation. Consumed source
        /// faces are trimmed to what remains, and at least one of them must vanish entirely. The
        /// faces are then sewn and checked for closure, consistency, volume and valid face loops.
        /// </summary>
        private static RalveLin.GeoObject.Shell TryRebuildFaceConsumingChamferForIxviTo(RalveLin.GeoObject.Shell source, RalveLin.GeoObject.Shell removedWedge, GeoPoint pointInRemovedWedge)
        {
            if (source == null || removedWedge == null) return null;

            bool traceChamfer = false;
            try
            {
                string traceRaw = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_CHAMFER");
                traceChamfer = traceRaw == "1" || string.Equals(traceRaw, "true", System.StringComparison.OrdinalIgnoreCase);
            }
            catch { }

            try
            {
                if (!removedWedge.Contains(pointInRemovedWedge))
                    return null;
            }
            catch
            {
                return null;
            }

            // One tolerance, max(eps*10000, 1e-6), serves for surface matching, 2D area booleans
            // and volume evaluation.
            double faceMatchPrecision = System.Math.Max(Precision.eps * 10000.0, 1e-6);
            double volumePrecision = faceMatchPrecision;
            double sourceVolume;
            double removedVolume;
            try
            {
                sourceVolume = System.Math.Abs(source.Volume(volumePrecision));
                removedVolume = System.Math.Abs(removedWedge.Volume(volumePrecision));
            }
            catch
            {
                return null;
            }

            if (!(sourceVolume > Precision.eps) || !(removedVolume > Precision.eps) || removedVolume >= sourceVolume - Precision.eps)
                return null;

            RalveLin.GeoObject.Face[] sourceFaces = source.Faces;
            RalveLin.GeoObject.Face[] wedgeFaces = removedWedge.Faces;
            // At least two wedge faces are needed: one matching a source face and one new boundary
            // face.
            if (sourceFaces == null || sourceFaces.Length == 0 || wedgeFaces == null || wedgeFaces.Length < 2)
                return null;

            Dictionary<Edge, Edge> sourceEdgeMap = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> sourceVertexMap = new Dictionary<Vertex, Vertex>();
            Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> sourceFaceMap = new Dictionary<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>();
            // The clone is made with maps so that untouched source faces can be taken from it by
            // lookup. A face count mismatch means some source face cannot be mapped, so the method
            // returns null.
            RalveLin.GeoObject.Shell resultWorking = source.Clone(sourceEdgeMap, sourceVertexMap, sourceFaceMap);
            if (resultWorking == null || sourceFaceMap.Count != sourceFaces.Length)
                return null;

            Dictionary<RalveLin.GeoObject.Face, System.Collections.Generic.List<RalveLin.Shapes.SimpleShape>> consumedRegionsBySourceFace = new Dictionary<RalveLin.GeoObject.Face, System.Collections.Generic.List<RalveLin.Shapes.SimpleShape>>();
            HashSet<RalveLin.GeoObject.Face> matchedWedgeFaces = new HashSet<RalveLin.GeoObject.Face>();
            // Overlaps with area at or below max(precision^2, eps^2*10000) are ignored as slivers.
            // With precision 1e-6 the floor is 1e-12, unless eps^2*10000 is larger.
            double minNonEmptyArea = System.Math.Max(faceMatchPrecision * faceMatchPrecision, Precision.eps * Precision.eps * 10000.0);

            for (int wedgeIndex = 0; wedgeIndex < wedgeFaces.Length; ++wedgeIndex)
            {
                RalveLin.GeoObject.Face wedgeFace = wedgeFaces[wedgeIndex];
                if (wedgeFace == null || wedgeFace.Surface == null) continue;
                for (int sourceIndex = 0; sourceIndex < sourceFaces.Length; ++sourceIndex)
                {
                    RalveLin.GeoObject.Face sourceFace = sourceFaces[sourceIndex];
                    if (sourceFace == null || sourceFace.Surface == null) continue;

                    ModOp2D sourceToWedge;
                    bool sameGeometry;
                    try
                    {
                        // SameGeometry compares the surfaces over both faces' parameter extents
                        // and supplies the 2D mapping between them. An exception counts as no
                        // match.
                        sameGeometry = wedgeFace.Surface.SameGeometry(wedgeFace.Area.GetExtent(), sourceFace.Surface, sourceFace.Area.GetExtent(), faceMatchPrecision, out sourceToWedge);
                    }
                    catch
                    {
                        sameGeometry = false;
                        sourceToWedge = ModOp2D.Null;
                    }
                    if (!sameGeometry) continue;

                    RalveLin.Shapes.SimpleShape overlapInWedgeSpace;
                    RalveLin.Shapes.CompoundShape overlap;
                    try
                    {
                        // The wedge face's area is transformed by the mapping from SameGeometry
                        // and intersected with a copy of the source face's area. An exception
                        // during this step skips the pair.
                        overlapInWedgeSpace = wedgeFace.Area.GetModified(sourceToWedge);
                        overlap = RalveLin.Shapes.CompoundShape.Intersection(
                            new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { sourceFace.Area.Clone() }),
                            new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { overlapInWedgeSpace.Clone() }),
                            faceMatchPrecision);
                    }
                    catch
                    {
                        continue;
                    }
                    if (overlap == null || overlap.Empty || System.Math.Abs(overlap.Area) <= minNonEmptyArea)
                        continue;

                    // Consumed regions accumulate per source face. One wedge face may add regions
                    // to several source faces, and one source face may collect regions from
                    // several wedge faces.
                    List<RalveLin.Shapes.SimpleShape> bucket;
                    if (!consumedRegionsBySourceFace.TryGetValue(sourceFace, out bucket))
                    {
                        bucket = new System.Collections.Generic.List<RalveLin.Shapes.SimpleShape>();
                        consumedRegionsBySourceFace.Add(sourceFace, bucket);
                    }
                    foreach (RalveLin.Shapes.SimpleShape overlapShape in overlap.SimpleShapes)
                    {
                        if (overlapShape != null && !overlapShape.Empty)
                            bucket.Add(overlapShape.Clone());
                    }
                    // A wedge face counts as matched as soon as one source face overlaps it.
                    matchedWedgeFaces.Add(wedgeFace);
                }
            }

            // Wedge faces that matched nothing form the new surface the chamfer exposes.
            System.Collections.Generic.List<RalveLin.GeoObject.Face> newBoundaryFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>();
            for (int wedgeIndex = 0; wedgeIndex < wedgeFaces.Length; ++wedgeIndex)
            {
                if (wedgeFaces[wedgeIndex] != null && !matchedWedgeFaces.Contains(wedgeFaces[wedgeIndex]))
                    newBoundaryFaces.Add(wedgeFaces[wedgeIndex]);
            }

            // This path needs at least one consumed source face and exactly one new
            // boundary face from the wedge.
            if (consumedRegionsBySourceFace.Count == 0 || newBoundaryFaces.Count != 1)
            {
                if (traceChamfer)
                {
                    try { System.Console.Error.WriteLine("[Chamfer consumed-face] rejected matches=" + consumedRegionsBySourceFace.Count + " newBoundaryFaces=" + newBoundaryFaces.Count); }
                    catch { }
                }
                return null;
            }

            System.Collections.Generic.List<RalveLin.GeoObject.Face> resultFaces = new System.Collections.Generic.List<RalveLin.GeoObject.Face>(sourceFaces.Length + 2);
            int fullyConsumedFaces = 0;
            // Source faces are processed in their original order. Faces with no consumed region
            // are taken from the clone, and a missing mapping aborts the whole rebuild.
            for (int sourceIndex = 0; sourceIndex < sourceFaces.Length; ++sourceIndex)
            {
                RalveLin.GeoObject.Face sourceFace = sourceFaces[sourceIndex];
                if (sourceFace == null) continue;

                System.Collections.Generic.List<RalveLin.Shapes.SimpleShape> matchedRegions;
                if (!consumedRegionsBySourceFace.TryGetValue(sourceFace, out matchedRegions))
                {
                    RalveLin.GeoObject.Face mappedFace;
                    if (!sourceFaceMap.TryGetValue(sourceFace, out mappedFace) || mappedFace == null)
                        return null;
                    resultFaces.Add(mappedFace);
                    continue;
                }

                // The consumed regions are subtracted one after another from the face's area. A
                // null from any difference aborts.
                RalveLin.Shapes.CompoundShape remaining = new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { sourceFace.Area.Clone() });
                for (int r = 0; r < matchedRegions.Count; ++r)
                {
                    remaining = RalveLin.Shapes.CompoundShape.Difference(
                        remaining,
                        new RalveLin.Shapes.CompoundShape(new RalveLin.Shapes.SimpleShape[] { matchedRegions[r].Clone() }),
                        faceMatchPrecision);
                    if (remaining == null) return null;
                }

                // A face whose area is used up is dropped from the result and counted as fully
                // consumed.
                if (remaining.Empty)
                {
                    ++fullyConsumedFaces;
                    continue;
                }

                foreach (RalveLin.Shapes.SimpleShape remainingShape in remaining.SimpleShapes)
                {
                    if (remainingShape == null || remainingShape.Empty) continue;
                    // A partly consumed face yields one new face for each remaining piece of its
                    // area. If any piece cannot be made into a face, the rebuild aborts.
                    RalveLin.GeoObject.Face remainingFace = MakeRemainingFaceAfterCutForIxviTo(sourceFace, remainingShape);
                    if (remainingFace == null) return null;
                    resultFaces.Add(remainingFace);
                }
            }

            // If no source face was fully consumed, the wedge does not remove a whole face and
            // this path is not used.
            if (fullyConsumedFaces == 0)
                return null;

            RalveLin.GeoObject.Face boundary = newBoundaryFaces[0].Clone() as RalveLin.GeoObject.Face;
            if (boundary == null) return null;
            // The boundary face separates the wedge from the kept body, so the kept body needs the
            // opposite orientation of the wedge's copy.
            boundary.ReverseOrientation();
            resultFaces.Add(boundary);

            RalveLin.GeoObject.Shell rebuilt = SewChamferFacesForIxviTo(resultFaces, "IxviTo FaceConsumingChamfer", true);
            if (rebuilt == null) return null;
            try { rebuilt.RecalcVertices(); } catch { }
            try { rebuilt.AssertOutwardOrientation(); } catch { }

            bool valid = false;
            double rebuiltVolume = double.NaN;
            try
            {
                rebuiltVolume = System.Math.Abs(rebuilt.Volume(volumePrecision));
                double expectedVolume = sourceVolume - removedVolume;
                // The volume tolerance is the same as in the exact-subtraction path:
                // max(sourceVolume*1e-6, volumePrecision^3*1000).
                double massTolerance = System.Math.Max(sourceVolume * 1e-6, volumePrecision * volumePrecision * volumePrecision * 1000.0);
                valid = rebuilt.OpenEdges.Length == 0
                    && rebuilt.CheckConsistency()
                    && System.Math.Abs(rebuiltVolume - expectedVolume) <= massTolerance
                    && RalveLin.GeoObject.BRepFaceLoopValidator.ValidateShell(rebuilt, volumePrecision, out var faceConsumingValidationReport);
            }
            catch
            {
                valid = false;
            }
            if (traceChamfer)
            {
                try
                {
                    System.Console.Error.WriteLine("[Chamfer consumed-face] sourceFaces=" + sourceFaces.Length
                        + " wedgeFaces=" + wedgeFaces.Length + " matchedSourceFaces=" + consumedRegionsBySourceFace.Count
                        + " fullyConsumed=" + fullyConsumedFaces + " resultFaces=" + rebuilt.Faces.Length
                        + " resultOpen=" + rebuilt.OpenEdges.Length
                        + " resultVolume=" + rebuiltVolume.ToString("G17", System.Globalization.CultureInfo.InvariantCulture)
                        + " valid=" + valid);
                }
                catch { }
            }
            if (!valid) return null;
            rebuilt.CopyAttributes(source);
            return rebuilt;
        }

        /// <summary>
        /// Builds the two conical faces of a chamfer along a circular edge between a plane face
        /// and a cylinder face, and returns a point that lies in the body that is kept.
        /// </summary>
        private static bool TryMakeConicalChamferFacesForCylinder(RalveLin.GeoObject.Face primaryFace, Edge edge, double primaryDist, double secondaryDist, out RalveLin.GeoObject.Face[] coneFaces, out GeoPoint pointInKeepBody)
        {
            coneFaces = null;
            pointInKeepBody = GeoPoint.Origin;
            if (primaryFace == null || edge == null) return false;

            RalveLin.GeoObject.Face otherFace = edge.OtherFace(primaryFace);
            if (otherFace == null) return false;

            RalveLin.GeoObject.Face planeFace = null;
            RalveLin.GeoObject.Face cylinderFace = null;
            double planeDist = 0.0;
            double cylinderDist = 0.0;
            // The edge must join exactly one plane face and one cylinder face. Each distance
            // follows its face, so primaryDist belongs to whichever of the two faces is the
            // primary one.
            if (primaryFace.Surface is RalveLin.GeoObject.PlaneSurface && otherFace.Surface is RalveLin.GeoObject.CylindricalSurface)
            {
                planeFace = primaryFace;
                cylinderFace = otherFace;
                planeDist = primaryDist;
                cylinderDist = secondaryDist;
            }
            else if (primaryFace.Surface is RalveLin.GeoObject.CylindricalSurface && otherFace.Surface is RalveLin.GeoObject.PlaneSurface)
            {
                cylinderFace = primaryFace;
                planeFace = otherFace;
                cylinderDist = primaryDist;
                planeDist = secondaryDist;
            }
            else return false;

            if (planeDist <= 0.0 || cylinderDist <= 0.0) return false;
            RalveLin.GeoObject.CylindricalSurface cyl = cylinderFace.Surface as RalveLin.GeoObject.CylindricalSurface;
            if (cyl == null) return false;

            GeoPoint circleCenter;
            double circleRadius;
            GeoVector radialDirection;
            if (!TryGetCircularChamferEdgeGeometry(edge, planeFace, out circleCenter, out circleRadius, out radialDirection))
                return false;

            // The cylinder axis is flipped, if needed, to point from the edge circle toward the
            // centroid of the cylinder face's vertices, that is, along the cylinder face away from
            // the plane.
            GeoVector axisIntoBody = cyl.ZAxis;
            if (axisIntoBody.IsNullVector()) return false;
            axisIntoBody.Norm();
            GeoVector otherCenter = CenterOfFaceVertices(cylinderFace) - circleCenter;
            if (Dot(axisIntoBody, otherCenter) < 0.0) axisIntoBody = -axisIntoBody;

            // capCenter is the centre of the circle where the chamfer meets the cylinder,
            // cylinderDist along the axis. For example, with the circle centre at the origin, an
            // axis along +z and cylinderDist 3, capCenter is (0,0,3).
            GeoPoint capCenter = circleCenter + cylinderDist * axisIntoBody;
            GeoVector capXAxis = radialDirection;
            if (capXAxis.IsNullVector()) capXAxis = cyl.XAxis;
            if (capXAxis.IsNullVector()) return false;
            capXAxis.Norm();

            // toEdgePoint runs from capCenter back to the circle centre, with length cylinderDist,
            // and serves as the cone's axis direction.
            GeoVector toEdgePoint = circleCenter - capCenter;
            if (toEdgePoint.IsNullVector()) return false;

            try
            {
                // The product (t×x)×t equals x|t|^2 − t(x·t). This is the part of capXAxis
                // perpendicular to the axis, so for a radial capXAxis it is capXAxis itself after
                // normalising. If capXAxis is parallel to the axis, capXAxis itself is used
                // instead.
                GeoVector capYAxis = (toEdgePoint ^ capXAxis) ^ toEdgePoint;
                if (capYAxis.IsNullVector()) capYAxis = capXAxis;
                capYAxis.Norm();

                double capRadius;
                if (!TryGetCylinderChamferCapOffset(planeFace, circleCenter, circleRadius, capYAxis, axisIntoBody, planeDist, cylinderDist, out capRadius, out pointInKeepBody))
                    return false;

                GeoVector capZAxis = toEdgePoint ^ capYAxis;
                if (capZAxis.IsNullVector()) return false;
                capZAxis.Norm();
                // circleOffset runs from the chamfer point on the plane (radius capRadius) to the
                // chamfer point on the cylinder (radius circleRadius, cylinderDist along the
                // axis). For example, with radius 10, capRadius 8 and cylinderDist 3, it is
                // (2,0,3).
                GeoVector circleOffset = (capCenter + circleRadius * capYAxis) - (circleCenter + capRadius * capYAxis);
                // The apex lies where the axis line meets the generator line. In the example, the
                // lines (0,0,3)+s(0,0,−3) and (10,0,3)+u(2,0,3) meet at u = −5, giving the apex
                // (0,0,−12).
                GeoPoint axisPoint = Geometry.IntersectLL(capCenter, toEdgePoint, capCenter + circleRadius * capYAxis, circleOffset);
                // The half-angle is the angle between the axis and the generator, folded to at
                // most 90 degrees. In the example the raw angle is about 146.3 degrees, which
                // folds to about 33.7 degrees, equal to atan(2/3).
                Angle openingAngle = new Angle(toEdgePoint, circleOffset);
                if ((double)openingAngle > System.Math.PI / 2.0)
                    openingAngle = new Angle(System.Math.PI) - openingAngle;

                RalveLin.GeoObject.ConicalSurface cone = new RalveLin.GeoObject.ConicalSurface(axisPoint, capYAxis, capZAxis, toEdgePoint.Normalized, (double)openingAngle, 0.0);
                // The v range runs between the parameters of the two circle centres on the cone
                // axis. It is sorted because the axis direction decides which of the two comes
                // first.
                double v0 = cone.PositionOf(capCenter).y;
                double v1 = cone.PositionOf(circleCenter).y;
                if (v0 > v1)
                {
                    double tmp = v0;
                    v0 = v1;
                    v1 = tmp;
                }

                // The cone band is split into two half faces, with u from 0 to π and from π to 2π.
                // Together they cover the full circle of the edge.
                RalveLin.GeoObject.Face face1 = RalveLin.GeoObject.Face.MakeFace(
                    cone.Clone(),
                    new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0.0, System.Math.PI, v0, v1)));
                RalveLin.GeoObject.Face face2 = RalveLin.GeoObject.Face.MakeFace(
                    cone.Clone(),
                    new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(System.Math.PI, 2.0 * System.Math.PI, v0, v1)));
                if (face1 == null || face2 == null) return false;

                coneFaces = new RalveLin.GeoObject.Face[] { face1, face2 };
                return true;
            }
            catch
            {
                coneFaces = null;
                pointInKeepBody = GeoPoint.Origin;
                return false;
            }
        }

        /// <summary>
        /// Reads the edge as a circle in one of two ways. A 3D ellipse that is a circle supplies
        /// its centre, radius and plane X direction directly. Otherwise the edge's 2D curve on the
        /// plane face must be a Circle2D. Its centre is mapped to 3D, the radius is measured to the
        /// curve point at parameter 0.5, and five samples must confirm both the radius and that the
        /// edge lies on the plane surface.
        /// </summary>
        private static bool TryGetCircularChamferEdgeGeometry(Edge edge, RalveLin.GeoObject.Face planeFace, out GeoPoint center, out double radius, out GeoVector radialDirection)
        {
            center = GeoPoint.Origin;
            radius = 0.0;
            radialDirection = GeoVector.NullVector;
            if (edge?.Curve3D == null || planeFace?.Surface == null) return false;

            RalveLin.GeoObject.Ellipse ell = edge.Curve3D as RalveLin.GeoObject.Ellipse;
            if (ell != null && ell.IsCircle)
            {
                center = ell.Center;
                radius = ell.Radius;
                Plane plane = ell.Plane;
                radialDirection = plane.DirectionX;
                return radius > Precision.eps && !radialDirection.IsNullVector();
            }

            RalveLin.Curve2D.ICurve2D c2d = null;
            try { c2d = edge.Curve2D(planeFace); } catch { }
            RalveLin.Curve2D.Circle2D circle2d = c2d as RalveLin.Curve2D.Circle2D;
            if (circle2d == null) return false;

            try
            {
                center = planeFace.Surface.PointAt(circle2d.Center);
                GeoPoint samplePoint = edge.Curve3D.PointAt(0.5);
                radialDirection = samplePoint - center;
                radius = radialDirection.Length;
                if (!(radius > Precision.eps) || radialDirection.IsNullVector()) return false;
                radialDirection.Norm();

                // The sampling tolerance is max(eps*100, radius*1e-7). For a radius of 10 this is
                // 1e-6, unless eps*100 is larger.
                double tol = System.Math.Max(Precision.eps * 100.0, radius * 1e-7);
                double[] fractions = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                for (int i = 0; i < fractions.Length; ++i)
                {
                    GeoPoint samplePointOnEdge = edge.Curve3D.PointAt(fractions[i]);
                    if (System.Math.Abs((samplePointOnEdge | center) - radius) > tol)
                        return false;
                    GeoPoint2D posInSurface = planeFace.Surface.PositionOf(samplePointOnEdge);
                    GeoPoint surfacePoint = planeFace.Surface.PointAt(posInSurface);
                    // Mapping a sample point to plane parameters and back must return the same
                    // point within tol; otherwise the edge leaves the plane.
                    if ((surfacePoint | samplePointOnEdge) > tol)
                        return false;
                }
                return true;
            }
            catch
            {
                center = GeoPoint.Origin;
                radius = 0.0;
                radialDirection = GeoVector.NullVector;
                return false;
            }
        }

        /// <summary>
        /// Decides whether the plane face's material lies outside or inside the edge circle. It
        /// probes one point just beyond the radius and one just within it, both along
        /// radialDirection. The cap radius then grows or shrinks by planeDist. If the probes are
        /// inconclusive or throw, the radius shrinks.
        /// </summary>
        private static bool TryGetCylinderChamferCapOffset(RalveLin.GeoObject.Face planeFace, GeoPoint centerOnCap, double radius, GeoVector radialDirection, GeoVector axisIntoBody, double planeDist, double cylinderDist, out double capRadius, out GeoPoint pointInKeepBody)
        {
            capRadius = radius - planeDist;
            pointInKeepBody = GeoPoint.Origin;
            if (radius <= Precision.eps) return false;
            if (radialDirection.IsNullVector() || axisIntoBody.IsNullVector()) return false;
            radialDirection.Norm();
            axisIntoBody.Norm();

            double capSign = -1.0;
            // probeDist is the largest of eps*1000, planeDist/4 and radius*1e-6, reduced to
            // radius/4 if it reaches the radius. For example, radius 10 and planeDist 2 give
            // probes at radii 10.5 and 9.5.
            double probeDist = System.Math.Max(Precision.eps * 1000.0, System.Math.Max(planeDist * 0.25, radius * 1e-6));
            if (probeDist >= radius) probeDist = radius * 0.25;
            try
            {
                GeoPoint2D outerPos = planeFace.Surface.PositionOf(centerOnCap + (radius + probeDist) * radialDirection);
                GeoPoint2D innerPos = planeFace.Surface.PositionOf(centerOnCap + (radius - probeDist) * radialDirection);
                bool outerIn = planeFace.Area.Contains(outerPos, false);
                bool innerIn = planeFace.Area.Contains(innerPos, false);
                // If only the outer probe lies in the face, the plane material surrounds the
                // circle, as around a hole, and the chamfer circle is larger than the edge.
                if (outerIn && !innerIn) capSign = 1.0;
                else if (!outerIn && innerIn) capSign = -1.0;
            }
            catch { }

            capRadius = radius + capSign * planeDist;
            // A shrinking cap can reach zero or less, for example radius 2 with planeDist 3, and
            // that case fails.
            if (capRadius <= Precision.eps) return false;

            // The probe point is placed about twice each chamfer distance away from the edge, and
            // never less than the distance plus eps*100. With radius 10, planeDist 2, cylinderDist
            // 3 and an inward cap, it lies at radius 6, six units along the axis.
            double safePlaneEps = System.Math.Max(planeDist * 2.0, planeDist + Precision.eps * 100.0);
            double safeCylEps = System.Math.Max(cylinderDist * 2.0, cylinderDist + Precision.eps * 100.0);
            pointInKeepBody = centerOnCap + (radius + capSign * safePlaneEps) * radialDirection + safeCylEps * axisIntoBody;
            return true;
        }
    }
}
