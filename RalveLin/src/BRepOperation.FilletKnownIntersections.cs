/*
 * Keeps the map from fillet edges to the face pairs they join in step as fillet faces are clipped
 * or sewn into a shell. One routine swaps two clipped faces in for their raw fillet faces. It then
 * moves tangential intersection records from each edge's original-edge marker onto the new edge
 * and clears the marker data. An audit routine runs only when fillet tracing is on and counts how
 * many known records still point at edges and faces of a fillet shell. The remap routine matches
 * each known record's edge to a sewn shell edge, by reference or by section geometry, and retires
 * records whose edge is gone or has become interior. It returns a new dictionary only when every
 * record was either mapped or retired.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns false before changing anything when any edge or clipped face is null or either
        /// edge has no raw fillet entry. Otherwise rawFillets keeps each edge's curve but now names
        /// the clipped face, and true is returned. In the tangential map, Item1 is the support face
        /// and is left alone; Item2 is the fillet face and is rewritten.
        /// </summary>
        private static bool IxviToApplyClippedFilletPair(
            Edge edge0,
            Edge edge1,
            Face clipped0,
            Face clipped1,
            Dictionary<Edge, Tuple<ICurve, Face>> rawFillets,
            Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges)
        {
            if (edge0 == null || edge1 == null || clipped0 == null || clipped1 == null ||
                !rawFillets.TryGetValue(edge0, out var raw0) ||
                !rawFillets.TryGetValue(edge1, out var raw1))
                return false;

            Face raw0Face = raw0.Item2;
            Face raw1Face = raw1.Item2;
            // Lookup from each raw fillet face to the clipped face that replaces it, used below to
            // rewrite the fillet side of intersection records.
            var rawToClipped = new Dictionary<Face, Face> {
                { raw0Face, clipped0 },
                { raw1Face, clipped1 }
            };

            // The curve stays the same; only the face paired with it changes.
            rawFillets[edge0] = new Tuple<ICurve, Face>(raw0.Item1, clipped0);
            rawFillets[edge1] = new Tuple<ICurve, Face>(raw1.Item1, clipped1);

            // Once the clipped faces replace the raw fillet faces, remove the
            // raw fillet marker from them.
            clipped0.UserData.Remove("BrepFillet.OriginalFace");
            clipped1.UserData.Remove("BrepFillet.OriginalFace");

            // Retain the original intersection records by replacing their raw
            // fillet faces with their clipped counterparts.
            foreach (var currentEdge in Extensions.Combine(clipped0.Edges, clipped1.Edges))
            {
                // Only edges whose 3D curve is a geometric object can carry the original-edge
                // marker; other edges are passed over untouched.
                var geoEdge = currentEdge.Curve3D as GeoObject.IGeoObject;
                if (geoEdge == null)
                    continue;

                var originalEdge = geoEdge.UserData.GetData(
                    "BrepFillet.OriginalEdge") as Edge;
                if (originalEdge == null)
                    continue;

                // Done for every marked edge, even when the original edge has no intersection
                // record.
                IxviToCopyRailLifecycle(originalEdge.Curve3D, currentEdge.Curve3D);

                if (tangentialIntersectionEdges.TryGetValue(originalEdge, out var original))
                {
                    // A fillet face that is neither of the two raw faces is kept as it is.
                    Face clipped = original.Item2;
                    if (rawToClipped.TryGetValue(original.Item2, out Face mapped))
                        clipped = mapped;
                    var clippedIntersection = new Tuple<Face, Face>(original.Item1, clipped);
                    tangentialIntersectionEdges[currentEdge] = clippedIntersection;
                    // When the clipped face still uses the original edge object, the record was
                    // just overwritten in place, so removing it would lose it.
                    if (!ReferenceEquals(currentEdge, originalEdge))
                        tangentialIntersectionEdges.Remove(originalEdge);
                }

                // Cleared whether or not a record was found for the original edge.
                geoEdge.UserData.Remove("BrepFillet.OriginalEdge");
            }

            return true;
        }

        /// <summary>
        /// Diagnostic only: returns at once unless fillet tracing is enabled, and changes neither
        /// argument. It reports how many records have a key edge on the shell and how many name a
        /// shell face as their fillet face (Item2).
        /// </summary>
        private static void IxviToAuditFilletKnownIntersections(
            GeoObject.Shell filletShell,
            Dictionary<Edge, Tuple<Face, Face>> knownIntersections)
        {
            if (!IxviToTraceFilletEnabled || filletShell == null || knownIntersections == null)
                return;

            var filletFaces = filletShell.Faces;
            var filletEdges = new List<Edge>();
            // Gathers each distinct edge by reference, so an edge bordering two faces is listed
            // once; the linear search makes this quadratic in edge count.
            foreach (var face in filletFaces)
            {
                foreach (var edge in face.Edges)
                {
                    bool exists = false;
                    foreach (var candidate in filletEdges)
                    {
                        if (ReferenceEquals(candidate, edge))
                        {
                            exists = true;
                            break;
                        }
                    }

                    if (!exists)
                        filletEdges.Add(edge);
                }
            }

            int liveEdges = 0;
            int liveFaces = 0;
            // A record can count as live for its edge, its face, both or neither, so the two
            // counts are independent.
            foreach (var item in knownIntersections)
            {
                bool edgeLive = false;
                bool faceLive = false;
                foreach (var face in filletFaces)
                {
                    if (ReferenceEquals(face, item.Value.Item2))
                        faceLive = true;
                }
                foreach (var edge in filletEdges)
                {
                    if (ReferenceEquals(edge, item.Key))
                    {
                        edgeLive = true;
                        break;
                    }
                }

                if (edgeLive)
                    liveEdges++;
                if (faceLive)
                    liveFaces++;
            }

            IxviToTraceFillet(
                "known intersection audit count=" + knownIntersections.Count +
                " liveEdges=" + liveEdges + " liveFaces=" + liveFaces);
        }

        /// <summary>
        /// Reads the input dictionary without modifying it. On every false return
        /// remappedIntersections stays null. Geometric matches rewrite the fillet face and the
        /// record's edge in place, so the record keeps its own edge object.
        /// </summary>
        private static bool IxviToTryRemapFilletKnownIntersections(
            GeoObject.Shell filletShell,
            Dictionary<Edge, Tuple<Face, Face>> knownIntersections,
            out Dictionary<Edge, Tuple<Face, Face>> remappedIntersections)
        {
            remappedIntersections = null;
            if (filletShell == null || knownIntersections == null)
                return false;

            var filletFaces = filletShell.Faces;
            if (filletFaces == null)
                return false;
            IxviToTraceFillet(
                "known intersection remap begin faces=" + filletFaces.Length +
                " known=" + knownIntersections.Count);

            // Parallel lists: sewnEdgeOwners[i] holds the distinct faces whose AllEdges include
            // filletEdges[i]. An edge found in one face has one owner; an edge shared by two faces
            // has two.
            var filletEdges = new List<Edge>();
            var sewnEdgeOwners = new List<List<Face>>();
            for (int faceIndex = 0; faceIndex < filletFaces.Length; faceIndex++)
            {
                var face = filletFaces[faceIndex];
                IxviToTraceFillet(
                    "known intersection remap face edges begin index=" + faceIndex);
                // Null faces and faces with no edge list are skipped rather than failing the
                // remap.
                var candidates = face?.AllEdges;
                IxviToTraceFillet(
                    "known intersection remap face edges end index=" + faceIndex);
                if (candidates == null)
                    continue;

                foreach (var edge in candidates)
                {
                    if (edge == null)
                        continue;

                    int existing = -1;
                    for (int i = 0; i < filletEdges.Count; i++)
                    {
                        if (ReferenceEquals(filletEdges[i], edge))
                        {
                            existing = i;
                            break;
                        }
                    }

                    if (existing < 0)
                    {
                        filletEdges.Add(edge);
                        sewnEdgeOwners.Add(new List<Face> { face });
                    }
                    else if (!sewnEdgeOwners[existing].Exists(
                        owner => ReferenceEquals(owner, face)))
                    {
                        sewnEdgeOwners[existing].Add(face);
                    }
                }
            }

            IxviToTraceFillet(
                "known intersection remap edge collection end edges=" + filletEdges.Count);
            var remapped = new Dictionary<Edge, Tuple<Face, Face>>();
            int identityEdges = 0;
            int geometricEdges = 0;
            int retiredEdges = 0;
            int remappedFaces = 0;
            foreach (var item in knownIntersections)
            {
                IxviToTraceFillet(
                    "known intersection remap item begin edge=" +
                    (item.Key?.GetHashCode().ToString() ?? "null"));
                // A record with a null edge or a null face on either side aborts the whole remap.
                if (item.Key == null || item.Value?.Item1 == null ||
                    item.Value.Item2 == null)
                {
                    IxviToTraceFillet(
                        "known intersection remap rejected: null topology");
                    return false;
                }

                // The identity pass stops at the first hit, and filletEdges lists each edge once,
                // so this yields zero or one candidate.
                var candidates = new List<int>();
                for (int i = 0; i < filletEdges.Count; i++)
                {
                    if (ReferenceEquals(filletEdges[i], item.Key))
                    {
                        candidates.Add(i);
                        break;
                    }
                }

                bool identityMatch = candidates.Count == 1;
                if (!identityMatch)
                {
                    // Geometric pass, run only when the record's edge object is not in the shell:
                    // every shell edge whose section geometry matches becomes a candidate.
                    for (int i = 0; i < filletEdges.Count; i++)
                    {
                        if (IxviToFilletSectionEdgesMatch(
                            item.Key, filletEdges[i], out _))
                        {
                            candidates.Add(i);
                        }
                    }
                }
                if (candidates.Count > 1)
                {
                    // Several geometric matches are narrowed to those owned by the record's old
                    // fillet face. The filter is kept only if exactly one survives; otherwise the
                    // full set stays and fails below. For example, three matches of which one
                    // belongs to that face leave one candidate.
                    var topologyMatches = candidates.FindAll(candidate =>
                        sewnEdgeOwners[candidate].Exists(owner =>
                        ReferenceEquals(owner, item.Value.Item2)));
                    if (topologyMatches.Count == 1)
                        candidates = topologyMatches;
                }
                if (candidates.Count == 0)
                {
                    // Retire records that no longer have a sewn fragment;
                    // ambiguous live edges still fail below.
                    retiredEdges++;
                    continue;
                }
                if (candidates.Count != 1)
                {
                    IxviToTraceFilletEdgeRemapCandidates(
                        item.Key, filletEdges, sewnEdgeOwners);
                    IxviToTraceFillet(
                        "known intersection remap rejected: edge candidates=" + candidates.Count);
                    return false;
                }

                int sewnEdgeIndex = candidates[0];
                // A matched edge shared by two or more faces lies inside the sewn shell, so its
                // record is retired rather than mapped.
                if (sewnEdgeOwners[sewnEdgeIndex].Count > 1)
                {
                    retiredEdges++;
                    continue;
                }
                // Here the edge has exactly one owner, because each listed edge starts with one
                // and edges with more were retired above. The lookup therefore succeeds only when
                // that owner is the old fillet face.
                Face filletFace = sewnEdgeOwners[sewnEdgeIndex].Find(owner =>
                    ReferenceEquals(owner, item.Value.Item2));
                if (filletFace == null)
                {
                    if (sewnEdgeOwners[sewnEdgeIndex].Count == 1)
                    {
                        // The sewn edge has a single new owner; move the
                        // record onto that face.
                        filletFace = sewnEdgeOwners[sewnEdgeIndex][0];
                        remappedFaces++;
                    }
                    else
                    {
                    IxviToTraceFillet(
                        "known intersection remap rejected: owner candidates=" +
                        sewnEdgeOwners[sewnEdgeIndex].Count);
                    return false;
                    }
                }

                var sewnEdge = filletEdges[sewnEdgeIndex];
                if (!identityMatch)
                {
                    // Geometric matches must also pass the endpoint direction test. forwardMatch
                    // tells whether the two edges run the same way, and the error and tolerance
                    // are reused by the replacement and the trace.
                    if (!IxviToTryGetFilletSectionEdgeDirection(
                        item.Key, sewnEdge, out bool forwardMatch,
                        out double geometricError, out double geometricTolerance))
                    {
                        IxviToTraceFillet(
                            "known intersection remap rejected: exact edge endpoint mismatch");
                        return false;
                    }

                    // Clone the sewn pcurve for the remap and the old pcurve
                    // for restoring the original edge on failure.
                    var sewnSupportPcurve = sewnEdge.Curve2D(filletFace)?.Clone();
                    var oldFilletPcurve = item.Key.Curve2D(item.Value.Item2)?.Clone();
                    if (sewnSupportPcurve == null || oldFilletPcurve == null)
                    {
                        IxviToTraceFillet(
                            "known intersection remap rejected: missing face pcurve");
                        return false;
                    }

                    // Preserve both topology orientation and the edge/face
                    // pcurve relation.
                    bool oldSupportForward = sewnEdge.Forward(filletFace);
                    bool oldFilletForward = item.Key.Forward(item.Value.Item2);
                    // Worked case: if the sewn edge is forward on the face (true) and the record's
                    // edge runs the other way (forwardMatch false), the record's edge is attached
                    // reversed (false).
                    bool targetForward = forwardMatch ?
                        oldSupportForward : !oldSupportForward;

                    // Moves the record's edge off its old fillet face onto the sewn face with the
                    // sewn pcurve, keeping its 3D curve unchanged.
                    if (!item.Key.RemapFacePreservingCurve3D(
                        item.Value.Item2, filletFace, sewnSupportPcurve,
                        targetForward))
                    {
                        IxviToTraceFillet(
                            "known intersection remap rejected: exact edge face remap failed");
                        return false;
                    }

                    bool replaced;
                    try
                    {
                        // Swaps the record's edge into the face's boundary in place of the sewn
                        // edge. Any exception counts as a failed replacement.
                        replaced = filletFace.ReplaceEdgeKnownDirection(
                            sewnEdge, item.Key, forwardMatch, true,
                            geometricTolerance, true, null, true);
                    }
                    catch
                    {
                        replaced = false;
                    }
                    if (!replaced)
                    {
                        // Restore the original fillet edge before rejecting;
                        // no caller should observe a partially paired record.
                        item.Key.RemapFacePreservingCurve3D(
                            filletFace, item.Value.Item2, oldFilletPcurve,
                            oldFilletForward);
                        IxviToTraceFillet(
                            "known intersection remap rejected: sewn edge replacement failed" +
                            " endpointError=" + geometricError.ToString("R") +
                            " tolerance=" + geometricTolerance.ToString("R"));
                        return false;
                    }
                }

                // The support face (Item1) is carried over; only the fillet face can change.
                var mapped = new Tuple<Face, Face>(item.Value.Item1, filletFace);
                // An earlier record under an equal key must agree on both faces. An agreeing
                // duplicate adds no entry, so the count check below then rejects the result.
                if (remapped.TryGetValue(item.Key, out Tuple<Face, Face> previous))
                {
                    if (!ReferenceEquals(previous.Item1, mapped.Item1) ||
                        !ReferenceEquals(previous.Item2, mapped.Item2))
                    {
                        IxviToTraceFillet(
                            "known intersection remap rejected: edge collision owners=" +
                            sewnEdgeOwners[sewnEdgeIndex].Count +
                            " supportSame=" + ReferenceEquals(previous.Item1, mapped.Item1) +
                            " filletSame=" + ReferenceEquals(previous.Item2, mapped.Item2));
                        return false;
                    }
                }
                else
                {
                    remapped.Add(item.Key, mapped);
                }
                // These counters only feed the trace line.
                if (identityMatch)
                    identityEdges++;
                else
                    geometricEdges++;
            }

            // Every record must end up mapped or retired. For example, 5 known with 3 mapped and 2
            // retired passes, while a collapsed duplicate leaves 4 of 5 and fails.
            if (remapped.Count + retiredEdges != knownIntersections.Count)
            {
                IxviToTraceFillet(
                    "known intersection remap rejected: count=" +
                    remapped.Count + "+" + retiredEdges + "/" + knownIntersections.Count);
                return false;
            }
            IxviToTraceFillet(
                "known intersection remap count=" + remapped.Count +
                " retiredEdges=" + retiredEdges +
                " identityEdges=" + identityEdges +
                " geometricEdges=" + geometricEdges +
                " remappedFaces=" + remappedFaces);
            // The only place the out value is set, so callers see a map only on success.
            remappedIntersections = remapped;
            return true;
        }
    }
}
