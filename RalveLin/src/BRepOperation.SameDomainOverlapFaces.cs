/*
 * Resolves pairs of faces from the two operands that lie on the same surface during a boolean
 * operation, both for pairs oriented alike (overlappingFaces) and for pairs oriented oppositely
 * (oppositeFaces). For each pair it computes the common parts with Common and records them in
 * faceToCommonFaces. For union it hands remainders to AddUnionOverlapDifferenceFaces, and for
 * difference it hands them to AddDifferenceOverlapSourceFaces. For planar union it first tries to
 * merge the whole connected group of overlapping plane faces into replacement faces built from the
 * union of their 2D areas. It then rebinds foreign intersection edges onto those replacements and
 * splits the replacement boundaries at section endpoints. Faces consumed by such a merge are
 * recorded so later pairs made only of them are discarded, and boundary-contact sections are
 * disconnected only after every pair has been processed.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns true only when the whole planar merge succeeds, and the caller then skips the
        /// general overlap path; on false the caller falls back to AddUnionOverlapDifferenceFaces.
        /// Section edges are rebound only after every replacement has been built and every section
        /// endpoint has been checked, so failures before that point leave the existing edges
        /// attached to their source faces.
        /// </summary>
        private bool IxviToTryAddPlanarSameDomainUnionFaces(Face face1, Face face2, ModOp2D secondToFirst, Set<Face> unionFaces, Set<Face> planarSameDomainUnionSources, List<(Edge edge, Face targetFace)> boundarySectionContacts)
        {
            // Decides whether area lies within covering up to precision. The leftover of area
            // minus covering must be empty, or small in area with every inner point and sampled
            // boundary point on or within precision of the covering. Example: an outline of length
            // 40 with precision 1e-6 tolerates at most 4e-5 of leftover area before any point is
            // sampled.
            bool CoveredAtPrecision(SimpleShape area, CompoundShape covering)
            {
                // A point counts when Contains accepts it or when it lies within precision of any
                // region of the covering, so leftover slivers along shared boundaries do not count
                // as uncovered.
                bool OnOrInside(GeoPoint2D du) => covering.Contains(du, true) || covering.SimpleShapes.Any(region => region.Distance(du) <= precision);
                CompoundShape cv = CompoundShape.Difference(new CompoundShape(area), covering, precision);
                // A failed difference cannot prove coverage, so the face is treated as not covered
                // and is unioned in.
                if (cv == null) return false;
                if (cv.Empty) return true;
                if (cv.Area > precision * area.Outline.Length) return false;
                foreach (SimpleShape df in cv.SimpleShapes)
                {
                    if (!OnOrInside(df.GetSomeInnerPoint())) return false;
                    foreach (ICurve2D di in df.Segments)
                    {
                        // Samples 33 parameters, 0, 1/32, …, 1, so both segment ends are tested as
                        // well.
                        for (int dn = 0; dn <= 32; ++dn) { if (!OnOrInside(di.PointAt(dn / 32.0))) return false; }
                    }
                }
                return true;
            }
            // Only plane faces can be merged this way; any other surface kind falls back to the
            // general path.
            if (!(face1?.Surface is PlaneSurface) || !(face2?.Surface is PlaneSurface)) return false;
            if(face1.Area == null || face2.Area == null || unionFaces == null || planarSameDomainUnionSources == null)
                return false;
            try
            {
                // Grows the group from face1 and face2 to every plane face linked to them through
                // a chain of overlapping pairs. The pass repeats until nothing new is added.
                // Example: with pairs (C,D) then (B,C), the first pass adds only C, the second
                // adds D, and the third adds nothing and ends the loop.
                HashSet<Face> sources = new HashSet<Face> {face1, face2};
                bool expanded;
                do
                {
                    expanded = false;
                    foreach(DoubleFaceKey pair in overlappingFaces.Keys)
                    {
                        if(pair.face1.Surface is PlaneSurface && pair.face2.Surface is PlaneSurface)
                        {
                            if(sources.Contains(pair.face1) || sources.Contains(pair.face2))
                            {
                                expanded |= sources.Add(pair.face1);
                                expanded |= sources.Add(pair.face2);
                            }
                        }
                    }
                }while(expanded);
                // Maps each group face to the ModOp2D that carries its 2D coordinates into face1's
                // parameter space. The map is reused later to place section midpoints and to
                // rebind edges.
                Dictionary<Face, ModOp2D> transforms = new Dictionary<Face, ModOp2D>();
                CompoundShape unionArea = null;
                // Larger faces are merged first, so a smaller face already inside the merged area
                // is caught by CoveredAtPrecision and skipped instead of being unioned again.
                foreach(Face source in sources.OrderByDescending(face => face.Area.Area))
                {
                    ModOp2D previousToFirst;
                    // Every group face must lie on face1's plane within precision; one mismatch
                    // abandons the whole merge.
                    if(!source.Surface.SameGeometry(source.Area.GetExtent(), face1.Surface, face1.Area.GetExtent(), precision, out previousToFirst))
                        return false;
                    transforms[source] = previousToFirst;
                    SimpleShape modifiedArea = source.Area.GetModified(previousToFirst);
                    // A covered face is left out of the area but stays in sources, so its edges
                    // and sections are still handled below.
                    if(unionArea != null && CoveredAtPrecision(modifiedArea, unionArea))
                        continue;
                    CompoundShape modifiedCompound = new CompoundShape(modifiedArea);
                    unionArea = unionArea == null ? modifiedCompound : CompoundShape.Union(unionArea, modifiedCompound, precision);
                    if(unionArea == null)
                        return false;
                }
                // The union may yield several disjoint regions; each one becomes its own
                // replacement face.
                if(unionArea == null || unionArea.Empty || unionArea.SimpleShapes.Length == 0)
                    return false;
                List<Face> replacements = new List<Face>();
                foreach(SimpleShape shape in unionArea.SimpleShapes)
                {
                    if(shape == null)
                        return false;
                    // The area is already in face1's coordinates, so a clone of face1's surface
                    // gives the replacement the right 3D placement.
                    Face replacement = Face.MakeFace(face1.Surface.Clone(), shape);
                    if(replacement == null)
                        return false;
                    // Swaps each rebuilt boundary curve for a copy of a matching source edge
                    // curve. A match needs endpoints within 1e-7 in either direction and the
                    // source curve within 1e-6 of 33 points of the replacement edge. The
                    // replacement boundary thus carries the source geometry rather than curves
                    // derived from the 2D union.
                    foreach(Edge replacementEdge in replacement.AllEdges)
                    {
                        if(replacementEdge.Curve3D == null)
                            continue;
                        ICurve2D replacementCurve2D = replacementEdge.Curve2D(replacement);
                        foreach(Edge sourceEdge in sources.SelectMany(f => f.AllEdges).Distinct())
                        {
                            if(sourceEdge.Curve3D == null)
                                continue;
                            double nativeError = Math.Max(replacementEdge.Curve3D.StartPoint | sourceEdge.Curve3D.StartPoint,
                                replacementEdge.Curve3D.EndPoint | sourceEdge.Curve3D.EndPoint);
                            double swappedError = Math.Max(replacementEdge.Curve3D.StartPoint | sourceEdge.Curve3D.EndPoint,
                                replacementEdge.Curve3D.EndPoint | sourceEdge.Curve3D.StartPoint);
                            // Example: a source edge runs P→Q and the replacement edge runs Q→P.
                            // nativeError is the distance P–Q, swappedError is 0, so the pair
                            // matches and the cloned curve is reversed below.
                            if(Math.Min(nativeError, swappedError) > 1e-7)
                                continue;
                            bool samePlane = true;
                            for(int sample = 0; sample <= 32 && samePlane; ++sample)
                            {
                                double error = sourceEdge.Curve3D.DistanceTo(replacement.Surface.PointAt(replacementCurve2D.PointAt(sample / 32.0)));
                                samePlane = double.IsFinite(error) && error <= 1e-6;
                            }
                            if(!samePlane)
                                continue;
                            ICurve replacementCurve = sourceEdge.Curve3D.Clone();
                            if(swappedError < nativeError)
                                replacementCurve.Reverse();
                            replacementEdge.Curve3D = replacementCurve;
                            break;
                        }
                    }
                    // The replacement takes face1's attributes and orientation, so it stands in
                    // for face1 in the result.
                    replacement.CopyAttributes(face1);
                    if(replacement.OrientedOutward != face1.OrientedOutward)
                        replacement.ReverseOrientation();
                    IxviToMarkBRepFaceImage(replacement, face1);
                    IxviToMarkPlanarSameDomainUnionFace(replacement);
                    replacements.Add(replacement);
                }
                if(replacements.Count == 0)
                    return false;
                // For each replacement, holds the foreign intersection edges it receives.
                // sectionTransfers lists each move with its old face, new face and mapping, so the
                // moves can be applied in order and undone in reverse.
                Dictionary<Face, Set<Edge>> replacementSectionEdges = new Dictionary<Face, Set<Edge>>();
                List<(Edge edge, Face oldFace, Face newFace, ModOp2D oldToNew)> sectionTransfers = new List<(Edge edge, Face oldFace, Face newFace, ModOp2D oldToNew)>();
                // Finds the replacement for each intersection edge of source that meets a face
                // outside the group. A source without an entry has nothing to move and succeeds.
                // The function fails only when an edge has no 2D curve or when no replacement
                // contains its mapped midpoint.
                bool AssignForeignSections(Face source, ModOp2D sourceToFirst)
                {
                    if(!faceToIntersectionEdges.TryGetValue(source, out Set<Edge> edges) || edges == null)
                        return true;
                    foreach(Edge edge in edges)
                    {
                        if(edge == null || edge.Curve3D == null)
                            continue;
                        Face otherFace = null;
                        if(edge.PrimaryFace == source)
                            otherFace = edge.SecondaryFace;
                        else if(edge.SecondaryFace == source)
                            otherFace = edge.PrimaryFace;
                        // Sections shared by two group members end up inside the merged area, so
                        // they are not moved.
                        if(otherFace == null || sources.Contains(otherFace))
                            continue;
                        // A section is skipped when it coincides with a boundary of the other face
                        // accepted by IxviToBoundaryEndsInsidePlanarUnion. That boundary is looked
                        // up among the partners' edges and the other face's own edges. A section
                        // is also skipped when IxviToForeignFaceEndsInsidePlanarUnion accepts the
                        // face pair. Skipped sections are neither rebound nor tracked.
                        bool terminatesInsidePlanarUnion = sources.Where(partner => partner != source)
                            .SelectMany(partner => partner.AllEdges)
                            .Concat(otherFace.AllEdges)
                            .Distinct()
                            .Any(boundary =>
                                (boundary.PrimaryFace == otherFace || boundary.SecondaryFace == otherFace) &&
                                boundary.Curve3D != null &&
                                IxviToBoundaryEndsInsidePlanarUnion(source, otherFace, boundary, edge) &&
                                Enumerable.Range(0, 9).All(sample =>
                                {
                                    // Nine samples at 0, 1/8, …, 1 must all lie within precision
                                    // of the boundary curve.
                                    double error = boundary.Curve3D.DistanceTo(edge.Curve3D.PointAt(sample / 8.0));
                                    return double.IsFinite(error) && error <= precision;
                                })) ||
                            IxviToForeignFaceEndsInsidePlanarUnion(source, otherFace);
                        if(terminatesInsidePlanarUnion)
                        {
                            IxviToTraceUnion("same-domain planar union skips inward terminal section " + IxviToFaceBrief(source) + " other=" + IxviToFaceBrief(otherFace));
                            continue;
                        }
                        ICurve2D curve2D = edge.Curve2D(source);
                        if(curve2D == null)
                            return false;
                        // The midpoint is carried into face1's parameter space, which is the space
                        // of every replacement. The first replacement whose area contains it
                        // receives the edge.
                        GeoPoint2D modifiedMiddle = sourceToFirst * curve2D.PointAt(0.5);
                        Face target = null;
                        foreach(Face replacement in replacements)
                        {
                            if(!replacement.Area.Contains(modifiedMiddle, true))
                                continue;
                            target = replacement;
                            break;
                        }
                        if(target == null)
                        {
                            IxviToTraceUnion("same-domain planar union could not assign foreign section " + IxviToFaceBrief(source) + " edge=" + edge.GetHashCode().ToString());
                            return false;
                        }
                        sectionTransfers.Add((edge, source, target, sourceToFirst));
                        // The indexer relies on every replacement already having an empty set,
                        // which the loop after this function fills in before any call.
                        replacementSectionEdges[target].Add(edge);
                    }
                    return true;
                }
                foreach(Face replacement in replacements)
                    replacementSectionEdges[replacement] = new Set<Edge>();
                foreach(Face source in sources)
                {
                    if(!AssignForeignSections(source, transforms[source]))
                        return false;
                }
                // Each section endpoint must be linked. A closed section whose ends coincide
                // counts as linked. Otherwise the endpoint must meet another section of the same
                // replacement or lie within precision of a boundary curve of the replacement. A
                // dangling end inside the face abandons the merge before any edge is rebound.
                foreach(Face replacement in replacements)
                {
                    Set<Edge> sectionEdges = replacementSectionEdges[replacement];
                    foreach(Edge section in sectionEdges)
                    {
                        Vertex[] endpoints = new[] { section.Vertex1, section.Vertex2 };
                        foreach(Vertex sectionEnd in endpoints)
                        {
                            GeoPoint sectionPoint = sectionEnd.Position;
                            bool sectionLinked = ((section.Vertex1.Position | section.Vertex2.Position) <= precision)
                                || sectionEdges.Any(otherSection => !ReferenceEquals(otherSection, section) &&
                                    ((otherSection.Vertex1.Position | sectionPoint) <= precision ||
                                    (otherSection.Vertex2.Position | sectionPoint) <= precision));
                            if(!sectionLinked)
                                sectionLinked = replacement.AllEdges.Any(boundary =>
                                {
                                    double error = boundary.Curve3D?.DistanceTo(sectionPoint) ?? double.PositiveInfinity;
                                    return double.IsFinite(error) && error <= precision;
                                });
                            if(!sectionLinked)
                            {
                                IxviToTraceUnion("same-domain planar union deferred: section ends inside replacement cap point=" + sectionPoint +
                                    " section=" + IxviToDescribeBRepEdge(section, null));
                                if(IxviToTraceUnionEnabled)
                                {
                                    foreach(Edge deferred in sectionEdges)
                                        IxviToTraceUnion("  deferred section " + IxviToDescribeBRepEdge(deferred, null) + " faces=" +
                                            IxviToFaceBrief(deferred.PrimaryFace) + "/" + IxviToFaceBrief(deferred.SecondaryFace));
                                }
                                return false;
                            }
                        }
                    }
                }
                // Counts applied transfers, so RestoreSections undoes only those, in reverse order
                // and with the inverse mapping. Example: if the third transfer fails, reboundCount
                // is 2, so indices 1 then 0 are restored. The function always returns false, so
                // callers can return its result directly.
                int reboundCount = 0;
                bool RestoreSections()
                {
                    for(int index = reboundCount - 1; index >= 0; --index)
                    {
                        var done = sectionTransfers[index];
                        done.edge.ReplaceFace(done.newFace, done.oldFace, done.oldToNew.GetInverse());
                    }
                    return false;
                }
                foreach(var transfer in sectionTransfers)
                {
                    if(!transfer.edge.ReplaceFace(transfer.oldFace, transfer.newFace, transfer.oldToNew))
                        return RestoreSections();
                    ++reboundCount;
                }
                // Splits each replacement boundary where section endpoints land on it. The
                // boundary may only be split by the group's boundary edges and the replacement's
                // own sections. Any failed split undoes the rebinding.
                foreach(Face replacement in replacements)
                {
                    Set<Edge> ownSectionEdges = replacementSectionEdges[replacement];
                    Set<Edge> sourceBoundaryEdges = new Set<Edge>(sources.SelectMany(source => source.AllEdges));
                    sourceBoundaryEdges.AddMany(ownSectionEdges);
                    if(!IxviToSplitPlanarUnionBoundaryAtSectionEndpoints(replacement, sourceBoundaryEdges))
                        return RestoreSections();
                }
                // A section that coincides with a boundary edge of the replacement moves to
                // boundarySectionContacts instead of being split later. A match needs endpoints
                // within precision in either direction plus SameEdge. The set is cloned because
                // sections are removed from it inside the loop.
                foreach(Face replacement in replacements)
                {
                    Set<Edge> sectionEdges = replacementSectionEdges[replacement];
                    foreach(Edge section in sectionEdges.Clone())
                    {
                        Edge boundary = replacement.AllEdges.FirstOrDefault(edge =>
                            (((edge.Vertex1.Position | section.Vertex1.Position) <= precision &&
                                (edge.Vertex2.Position | section.Vertex2.Position) <= precision) ||
                            ((edge.Vertex1.Position | section.Vertex2.Position) <= precision &&
                                (edge.Vertex2.Position | section.Vertex1.Position) <= precision)) &&
                            SameEdge(edge, section, precision));
                        if(boundary == null)
                            continue;
                        if(IxviToTraceUnionEnabled)
                        {
                            Face other = section.PrimaryFace == replacement ? section.SecondaryFace : section.PrimaryFace;
                            IxviToTraceUnion("boundary section contact cap=" + IxviToFaceBrief(replacement) + " other=" + IxviToFaceBrief(other) +
                                " processed=" + planarSameDomainUnionSources.Contains(other).ToString() +
                                " pendingPair=" + overlappingFaces.Keys.Any(pair => ReferenceEquals(pair.face1, other) || ReferenceEquals(pair.face2, other)).ToString() +
                                " section=" + IxviToDescribeBRepEdge(section, null));
                        }
                        boundarySectionContacts.Add((section, replacement));
                        sectionEdges.Remove(section);
                    }
                    // Remaining sections are registered as intersection edges of the replacement,
                    // so a later split cuts it. In that case the replacement is not added to
                    // unionFaces here. Without remaining sections the replacement goes straight
                    // into unionFaces.
                    if(sectionEdges.Count > 0)
                    {
                        faceToIntersectionEdges[replacement] = sectionEdges;
                        IxviToTraceUnion("same-domain planar union schedules exact foreign-section split " + IxviToFaceBrief(replacement) + " sections=" + sectionEdges.Count.ToString());
                    }
                    else
                    {
                        IxviToMarkPlanarSameDomainUnionFace(replacement);
                        unionFaces.Add(replacement);
                    }
                }
                // Recording the whole group lets CollectOverlappingCommonFaces discard later pairs
                // made only of these faces, without computing their common parts.
                planarSameDomainUnionSources.AddMany(sources);
                IxviToTraceUnion("same-domain planar union replaces source faces " + IxviToFaceBrief(face1) + " + " + IxviToFaceBrief(face2) +
                    $" area={unionArea.Area:G17} regions={unionArea.SimpleShapes.Length} " +
                    "faces=" + IxviToFaceSetInfo(replacements));
                return true;
            }
            catch
            {
                // Any exception ends the merge with false, and the caller uses the general overlap
                // path. Rebound sections are not restored on this path.
                return false;
            }
        }

        /// <summary>
        /// Splits every boundary edge of planarFace at section endpoints that fall strictly inside
        /// it. Endpoints near a boundary vertex are merged into that vertex instead. A null face, a
        /// non-plane face or an empty set needs no work and returns true. The method returns false
        /// on an exception or when a split yields an unexpected number of parts.
        /// </summary>
        private bool IxviToSplitPlanarUnionBoundaryAtSectionEndpoints(Face planarFace, Set<Edge> sectionEdges)
        {
            if(planarFace == null || !(planarFace.Surface is PlaneSurface) ||
                sectionEdges == null || sectionEdges.Count == 0)
                return true;
            try
            {
                Edge[] boundaryEdges = planarFace.AllEdges;
                // Example: with precision 1e-6 the tolerance is 1e-5, unless Precision.eps * 1000
                // is larger.
                double parameterTolerance = Math.Max(precision * 10.0, Precision.eps * 1000.0);
                int splitCount = 0;
                int canonicalisedVertexCount = 0;
                foreach(Edge boundary in boundaryEdges)
                {
                    if(boundary?.Curve3D == null || boundary.Curve3D.Length <= Precision.eps)
                        continue;
                    SortedList<double, Vertex> splitPoints = new SortedList<double, Vertex>();
                    // Converts the distance tolerance into a fraction of the curve parameter, with
                    // a floor of 1e-10. Example: a length-20 edge with tolerance 1e-5 gives 5e-7,
                    // so splits closer than that to either end are ignored.
                    double minimumSplitParameter = Math.Max(1e-10, parameterTolerance / Math.Max(boundary.Curve3D.Length, Precision.eps));
                    foreach(Edge section in sectionEdges)
                    {
                        if(section == null)
                            continue;
                        Vertex[] endpoints = new[] { section.Vertex1, section.Vertex2 };
                        foreach(Vertex endpoint in endpoints)
                        {
                            if(endpoint == null)
                                continue;
                            // An endpoint close to an existing vertex is merged into it and
                            // counted, and it is not used as a split point as well.
                            if(!ReferenceEquals(endpoint, boundary.Vertex1) &&
                                (endpoint.Position | boundary.Vertex1.Position) <= parameterTolerance)
                            {
                                boundary.Vertex1.MergeWith(endpoint);
                                ++canonicalisedVertexCount;
                                continue;
                            }
                            if(!ReferenceEquals(endpoint, boundary.Vertex2) &&
                                (endpoint.Position | boundary.Vertex2.Position) <= parameterTolerance)
                            {
                                boundary.Vertex2.MergeWith(endpoint);
                                ++canonicalisedVertexCount;
                                continue;
                            }
                            if(ReferenceEquals(endpoint, boundary.Vertex1) || ReferenceEquals(endpoint, boundary.Vertex2))
                                continue;
                            // PositionOf returns a parameter even for a point off the curve, so
                            // the point at that parameter is checked against the endpoint next.
                            double parameter = boundary.Curve3D.PositionOf(endpoint.Position);
                            if(!double.IsFinite(parameter) || parameter <= minimumSplitParameter || parameter >= 1.0 - minimumSplitParameter)
                                continue;
                            GeoPoint pointOnBoundary = boundary.Curve3D.PointAt(parameter);
                            if((pointOnBoundary | endpoint.Position) > parameterTolerance)
                                continue; // Not on this boundary; do not create a false spur.
                            // The SortedList is keyed by parameter, so the split points are passed
                            // to Split in order along the curve.
                            IxviToTryAddSortedSplitVertex(splitPoints, parameter, endpoint, minimumSplitParameter);
                        }
                    }
                    if(splitPoints.Count == 0)
                        continue;
                    // Split must return exactly one more part than there are split points; any
                    // other result fails the refinement.
                    Edge[] splitParts = boundary.Split(splitPoints, Math.Max(precision, Precision.eps));
                    if(splitParts == null || splitParts.Length != splitPoints.Count + 1)
                        return false;
                    // The unsplit edge is detached from its end vertices, so only the split parts
                    // remain connected there.
                    boundary.Vertex1.RemoveEdge(boundary);
                    boundary.Vertex2.RemoveEdge(boundary);
                    splitCount += splitPoints.Count;
                }
                IxviToTraceUnion("same-domain planar union boundary pave refinement " + IxviToFaceBrief(planarFace) +
                    " splits=" + splitCount.ToString() +
                    " canonicalEndpoints=" + canonicalisedVertexCount.ToString());
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Walks the overlapping pairs and returns their common faces for the result. Along the way
        /// it fills discardedFaces and differenceFaces, and it may replace planar union pairs with
        /// merged faces. Boundary-contact sections gathered during the planar merges are
        /// disconnected only after the loop.
        /// </summary>
        private Set<Face> CollectOverlappingCommonFaces(Set<Face> discardedFaces, Set<Face> differenceFaces, Set<Face> planarSameDomainUnionSources)
        {
            Set<Face> resultFaces = new Set<Face>();
            List<(Edge edge, Face targetFace)> pendingBoundarySectionContacts = new List<(Edge edge, Face targetFace)>();
            foreach (KeyValuePair<DoubleFaceKey, ModOp2D> item in overlappingFaces)
            {
                // Both faces were absorbed by an earlier planar merge, so the pair is simply
                // discarded. A pair with only one absorbed face is still processed.
                if(planarSameDomainUnionSources.Contains(item.Key.face1) && planarSameDomainUnionSources.Contains(item.Key.face2))
                {
                    discardedFaces.Add(item.Key.face1);
                    discardedFaces.Add(item.Key.face2);
                    continue;
                }
                ModOp2D inverse;
                // A non-invertible mapping skips the pair entirely, and neither face is discarded.
                try { inverse = item.Value.GetInverse(); }
                catch (ModOpException) { continue; }
                Stopwatch commonSw = operation == Operation.union && IxviToTraceUnionEnabled ? Stopwatch.StartNew() : null;
                var commons = Common(item.Key.face1, item.Key.face2, inverse);
                bool planarSameDomainUnionReplaced = false;
                if (commonSw != null)
                {
                    commonSw.Stop();
                    IxviToTraceUnion("overlap common time " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                        $" ms={commonSw.ElapsedMilliseconds} common={commons.Count}");
                }
                if (commons.Count > 0)
                {
                    // The sliver check applies only to non-planar pairs in union, so planar pairs
                    // still reach the merge attempt.
                    if (operation == Operation.union && !(item.Key.face1.Surface is PlaneSurface && item.Key.face2.Surface is PlaneSurface) && IxviToIsSliverCommon(commons.Keys, item.Key.face1, item.Key.face2))
                    {
                        IxviToTraceUnion("skip overlap sliver common pair " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                            " common=" + IxviToFaceSetInfo(commons.Keys));
                        continue;
                    }
                    if(operation == Operation.union)
                    {
                        IxviToTraceUnion("overlap common pair " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                            $" common={commons.Count}");
                    }
                    if (operation == Operation.union)
                    {
                        // differenceFaces is passed as unionFaces, so merged replacements without
                        // pending sections join the difference faces directly.
                        planarSameDomainUnionReplaced = IxviToTryAddPlanarSameDomainUnionFaces(item.Key.face1, item.Key.face2, inverse, differenceFaces, planarSameDomainUnionSources, pendingBoundarySectionContacts);
                        if(!planarSameDomainUnionReplaced)
                            AddUnionOverlapDifferenceFaces(differenceFaces, item.Key.face1, item.Key.face2, commons.Keys, inverse, item.Value, false);
                    }
                    else if(operation == Operation.difference)
                    {
                        AddDifferenceOverlapSourceFaces(differenceFaces, item.Key.face1, item.Key.face2, inverse, false);
                    }
                    discardedFaces.Add(item.Key.face1);
                    discardedFaces.Add(item.Key.face2);
                    Set<Face> set;
                    if (!faceToCommonFaces.TryGetValue(item.Key.face1, out set))
                        faceToCommonFaces[item.Key.face1] = set = new Set<Face>();
                    set.AddMany(commons.Keys);
                    if (!faceToCommonFaces.TryGetValue(item.Key.face2, out set))
                        faceToCommonFaces[item.Key.face2] = set = new Set<Face>();
                    set.AddMany(commons.Keys);
                }
                // Common faces enter the result only for non-difference operations, and only when
                // no planar merge replaced the pair.
                foreach(KeyValuePair<Face, Set<Edge>> commonItem in commons)
                {
                    if (operation != Operation.difference)
                    {
                        if(!planarSameDomainUnionReplaced)
                            resultFaces.Add(commonItem.Key);
                    }
                }
            }
            // Disconnects each recorded contact only if the edge still references its target face.
            // The check is by reference, since the edge may have been rebound since it was
            // recorded.
            foreach(var boundaryContact in pendingBoundarySectionContacts)
            {
                if(ReferenceEquals(boundaryContact.edge.PrimaryFace, boundaryContact.targetFace) ||
                    ReferenceEquals(boundaryContact.edge.SecondaryFace, boundaryContact.targetFace))
                {
                    boundaryContact.edge.DisconnectFromFace(boundaryContact.targetFace);
                }
            }
            return resultFaces;
        }

        /// <summary>
        /// Returns true when either face already has a non-empty set of intersection edges, which
        /// means the section split will handle the pair.
        /// </summary>
        private bool IxviToDifferenceUsesSectionSplit(Face sourceFace, Face toolFace)
        {
            if(this.faceToIntersectionEdges == null)
                return false;
            if(sourceFace != null && this.faceToIntersectionEdges.TryGetValue(sourceFace, out Set<Edge> sourceEdges) && sourceEdges != null && sourceEdges.Count > 0)
                return true;
            if(toolFace != null && this.faceToIntersectionEdges.TryGetValue(toolFace, out Set<Edge> toolEdges) && toolEdges != null && toolEdges.Count > 0)
                return true;
            return false;
        }

        /// <summary>
        /// Adds to differenceFaces what remains of sourceFace after removing toolFace. This is
        /// deferred when section edges exist for either face. An exception is logged and swallowed,
        /// so a failed pair adds nothing.
        /// </summary>
        private void AddDifferenceOverlapSourceFaces(Set<Face> differenceFaces, Face sourceFace, Face toolFace, ModOp2D toolToSource, bool toolIsOpposite)
        {
            if(IxviToDifferenceUsesSectionSplit(sourceFace, toolFace))
            {
                IxviToTraceBRepOperation("same-domain difference defer to section split " + IxviToFaceBrief(sourceFace) + " - " + IxviToFaceBrief(toolFace) +
                    $" opposite={toolIsOpposite}");
                return;
            }
            try
            {
                List<Face> remainders = Difference(sourceFace, toolFace, toolToSource, toolIsOpposite);
                differenceFaces.AddMany(remainders);
                IxviToTraceBRepOperation("same-domain difference source remainder " + IxviToFaceBrief(sourceFace) + " - " + IxviToFaceBrief(toolFace) +
                    $" opposite={toolIsOpposite} => " + IxviToFaceSetInfo(remainders));
            }
            catch(Exception exception)
            {
                IxviToTraceBRepOperation("same-domain difference source remainder failed " + IxviToFaceBrief(sourceFace) + " - " + IxviToFaceBrief(toolFace) +
                    " reason=" + exception.GetType().Name + " " + exception.Message);
            }
        }

        /// <summary>
        /// Handles the oppositely oriented pairs in the same way, but without the planar merge, and
        /// the sliver check in union covers every pair. face1's common set gets the computed common
        /// faces. face2's set gets copies re-based onto face2's surface and tagged as opposite. The
        /// result receives both the copies and the original common faces.
        /// </summary>
        private Set<Face> CollectOppositeCommonFaces(Set<Face> discardedFaces, Set<Face> differenceFaces)
        {
            Set<Face> resultFaces = new Set<Face>();
            foreach (KeyValuePair<DoubleFaceKey, ModOp2D> item in oppositeFaces)
            {
                ModOp2D inverse;
                try { inverse = item.Value.GetInverse(); }
                catch (ModOpException) { continue; }
                Stopwatch commonSw = operation == Operation.union && IxviToTraceUnionEnabled ? Stopwatch.StartNew() : null;
                var commons = Common(item.Key.face1, item.Key.face2, inverse);
                if (commonSw != null)
                {
                    commonSw.Stop();
                    IxviToTraceUnion("opposite common time " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                        $" ms={commonSw.ElapsedMilliseconds} common={commons.Count}");
                }
                if (commons.Count > 0)
                {
                    if (operation == Operation.union && IxviToIsSliverCommon(commons.Keys, item.Key.face1, item.Key.face2))
                    {
                        IxviToTraceUnion("skip opposite sliver common pair " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                            " common=" + IxviToFaceSetInfo(commons.Keys));
                        continue;
                    }
                    if(operation == Operation.union)
                    {
                        IxviToTraceUnion("opposite common pair " + IxviToFaceBrief(item.Key.face1) + " <-> " + IxviToFaceBrief(item.Key.face2) +
                            $" common={commons.Count}");
                    }
                    if (operation == Operation.union)
                    {
                        AddUnionOverlapDifferenceFaces(differenceFaces, item.Key.face1, item.Key.face2, commons.Keys, inverse, item.Value, true);
                    }
                    else if(operation == Operation.difference)
                    {
                        AddDifferenceOverlapSourceFaces(differenceFaces, item.Key.face1, item.Key.face2, inverse, true);
                    }
                    discardedFaces.Add(item.Key.face1);
                    discardedFaces.Add(item.Key.face2);
                    Set<Face> set;
                    if (!faceToCommonFaces.TryGetValue(item.Key.face1, out set))
                        faceToCommonFaces[item.Key.face1] = set = new Set<Face>();
                    set.AddMany(commons.Keys);
                    if (!faceToCommonFaces.TryGetValue(item.Key.face2, out set))
                        faceToCommonFaces[item.Key.face2] = set = new Set<Face>();
                    foreach (Face f in commons.Keys)
                    {
                        // The copy is moved onto face2's surface with the pair's mapping, and the
                        // original common face is kept for face1's set.
                        Face modified = f.CloneWithVertices();
                        modified.ModifySurface(item.Key.face2.Surface, item.Value);
                        set.Add(modified);
                        modified.UserData["BRepIntersection.IsOpposite"] = true;
                        resultFaces.Add(modified);
                    }
                }
                // The original common faces are added to the result for every operation.
                resultFaces.AddMany(commons.Keys);
            }
            return resultFaces;
        }
    }
}
