/*
 * Builds, per support face, a list of curved junction rail edges, and separately records the
 * junction face that owned a rail matched to a support by geometry. RefreshCurvedJunctionRails
 * clears both registries and collects the faces beside the selected edges. It then registers rails
 * from the known-intersection table. Next it either accepts rails from junction faces that border
 * those faces, returning early in distributed mode, or scans each junction face's edges to defer
 * or best-fit them. All registration goes through RegisterJunctionRail, which filters and
 * deduplicates. TryGetSingleTangentPoint and TryBuildDirectSupportReplacement test a raw face
 * against a support surface and clone a support face with a selected outline edge swapped for a
 * tangent rail.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        private sealed partial class CurvedJunctionContext {
            /// <summary>
            /// Rebuilds both registries from scratch on each call. The order matters: selected
            /// faces first, then the intersection table, then the junction faces, so earlier stages
            /// can claim a rail before the best-fit search sees it.
            /// </summary>
            internal void RefreshCurvedJunctionRails() {
                TraceStage("junction refresh: registry scan started");
                // Clearing here discards every rail registered before this call, including ones
                // added through RegisterJunctionRail from elsewhere.
                curvedJunctionRailsBySupport.Clear();
                unregisteredJunctionRailOwnersBySupport.Clear();
                // Holds the faces on either side of any selected edge. Null edges and missing
                // faces are skipped, and the set merges a face shared by two selected edges.
                HashSet<Face> selectedFaces = new HashSet<Face>();
                for (int i = 0; i < selectedEdges.Length; i++) {
                    Edge selected = selectedEdges[i];
                    if (selected?.PrimaryFace != null) {
                        selectedFaces.Add(selected.PrimaryFace);
                    }
                    if (selected?.SecondaryFace != null) {
                        selectedFaces.Add(selected.SecondaryFace);
                    }
                }
                // Each entry maps an edge to a face pair; the trace below labels Item2 as the
                // junction and Item1 is used as the owner.
                foreach (KeyValuePair<Edge, Tuple<Face, Face>> item in knownIntersections) {
                    if (item.Key?.Curve3D == null) {
                        continue;
                    }
                    // Entries with no owner face, or whose edge fails IsPhysicalRail, are not
                    // registered.
                    if (item.Value?.Item1 == null || !IsPhysicalRail(item.Key)) {
                        continue;
                    }
                    // A rail is skipped when some raw fillet has the same Item2 and its selected
                    // edge borders the owner face. Its tangent-rail list must also contain this
                    // rail.
                    bool coveredByRawFillet = rawFillets.Any(raw =>
                        raw.Value.Item2 == item.Value.Item2
                        && (raw.Key.PrimaryFace == item.Value.Item1 || raw.Key.SecondaryFace == item.Value.Item1)
                        && tangentRailsBySelectedEdge.TryGetValue(raw.Key, out Edge[] tangentRails)
                        && tangentRails.Contains(item.Key));
                    if (coveredByRawFillet) {
                        continue;
                    }
                    // The rail is always registered on its owner. If the owner is not itself a
                    // selected face, the rail is also registered on every selected face whose
                    // surface has the same geometry over both domains within localPrecision.
                    Face owner = item.Value.Item1;
                    RegisterJunctionRail(owner, item.Key, null);
                    if (!selectedFaces.Contains(owner)) {
                        foreach (Face support in selectedFaces) {
                            if (support == owner) {
                                continue;
                            }
                            if (support?.Surface == null || owner.Surface == null) {
                                continue;
                            }
                            bool sameGeometry;
                            // An exception from SameGeometry counts as no match, and the returned
                            // 2D transform is discarded.
                            try {
                                sameGeometry = owner.Surface.SameGeometry(owner.Domain, support.Surface, support.Domain, localPrecision, out ModOp2D _);
                            } catch {
                                sameGeometry = false;
                            }
                            if (sameGeometry) {
                                RegisterJunctionRail(support, item.Key, null);
                                trace?.Invoke("exact junction support rail remapped owner=" + owner.GetHashCode().ToString() + " support=" + support.GetHashCode().ToString() + " surface=" + support.Surface.GetType().Name);
                            }
                        }
                    }
                    // The trace is written for every accepted entry, whether or not it was also
                    // remapped to a selected face.
                    trace?.Invoke("exact junction support rail support=" + owner.GetHashCode().ToString()
                        + " surface=" + (owner.Surface?.GetType().Name ?? "null")
                        + " junction=" + (item.Value.Item2?.GetHashCode().ToString() ?? "null")
                        + " physical=" + IsPhysicalRail(item.Key).ToString()
                        + " constructionOnly=" + IsConstructionOnlyRail(item.Key).ToString()
                        + " origin=" + BRepOperation.IxviToGetRailOrigin(item.Key.Curve3D)
                        + " endpoints=" + item.Key.Vertex1.Position.ToString()
                        + "->" + item.Key.Vertex2.Position.ToString());
                }
                TraceStage("junction refresh: registry scan completed");
                // In distributed mode, the only rails taken are physical edges of junction faces
                // whose face on the other side is a selected face. Nothing is deferred, there is
                // no best-fit search, and the return skips the face scan below.
                if (allowDistributedJunctionPatches) {
                    foreach (Face junction in junctionFaces) {
                        if (junction == null) {
                            continue;
                        }
                        foreach (Edge rail in junction.AllEdges) {
                            if (rail?.Curve3D == null || !IsPhysicalRail(rail)) {
                                continue;
                            }
                            // Picks the face on the opposite side of the rail, or null when the
                            // junction is on neither side.
                            Face neighbour = rail.PrimaryFace == junction ? rail.SecondaryFace : rail.SecondaryFace == junction ? rail.PrimaryFace : null;
                            if (neighbour != null && selectedFaces.Contains(neighbour)) {
                                RegisterJunctionRail(neighbour, rail, null);
                            }
                        }
                    }
                    TraceStage("junction refresh: registered distributed rails accepted");
                    return;
                }
                // The counter advances before the null check, so stage labels match the
                // enumeration position even when null entries are skipped.
                int faceIndex = 0;
                foreach (Face junction in junctionFaces) {
                    TraceStage("junction refresh: face " + faceIndex.ToString() + " started");
                    faceIndex++;
                    if (junction == null) {
                        continue;
                    }
                    foreach (Edge rail in junction.AllEdges) {
                        if (rail?.Curve3D == null) {
                            continue;
                        }
                        // Non-physical rails are never registered here. When the rail is in
                        // knownIntersections and IxviToIsPhysicalCurvedJunctionRail is false for
                        // its curve, it is queued in pendingJunctionCalculationRails and its
                        // junction face is marked calculation-only. Otherwise it is only traced.
                        if (!IsPhysicalRail(rail)) {
                            bool registeredCalculationRail = knownIntersections.ContainsKey(rail) && !BRepOperation.IxviToIsPhysicalCurvedJunctionRail(rail.Curve3D);
                            if (registeredCalculationRail) {
                                pendingJunctionCalculationRails.Add(rail);
                                calculationOnlyJunctionFaces.Add(junction);
                            }
                            trace?.Invoke("deferred junction calculation boundary=" + rail.GetHashCode().ToString() + " curve=" + rail.Curve3D.GetType().Name + " registeredCalculationRail=" + registeredCalculationRail.ToString());
                            continue;
                        }
                        Face neighbour = null;
                        if (rail.PrimaryFace == junction) {
                            neighbour = rail.SecondaryFace;
                        } else if (rail.SecondaryFace == junction) {
                            neighbour = rail.PrimaryFace;
                        }
                        // Supports are tried in priority order: a selected neighbour across the
                        // rail, then the owner from the intersection table, then the best-fit
                        // search.
                        if (neighbour != null && selectedFaces.Contains(neighbour)) {
                            RegisterJunctionRail(neighbour, rail, null);
                            continue;
                        }
                        if (knownIntersections.TryGetValue(rail, out Tuple<Face, Face> known) && known?.Item1 != null) {
                            RegisterJunctionRail(known.Item1, rail, null);
                            continue;
                        }
                        // The search keeps the candidate with the smallest residual. Ties are
                        // broken by the larger normal alignment, which starts at -1 so any
                        // computed alignment beats it.
                        Face bestSupport = null;
                        double bestResidual = double.MaxValue;
                        double bestAlignment = -1d;
                        foreach (Face candidate in selectedFaces) {
                            if (candidate?.Surface == null) {
                                continue;
                            }
                            double residual = 0d;
                            double alignment = -1d;
                            try {
                                // The residual is the largest distance between five rail samples
                                // and their projections onto the candidate surface. For distances
                                // 0, 2e-6, 5e-6, 1e-6 and 0 the residual is 5e-6, which qualifies
                                // only if localPrecision is at least that.
                                double[] samples = new double[]{0d, 0.25, 0.5, 0.75, 1d};
                                for (int k = 0; k < samples.Length; k++) {
                                    GeoPoint onRail = rail.Curve3D.PointAt(samples[k]);
                                    GeoPoint onSurface = candidate.Surface.PointAt(candidate.Surface.PositionOf(onRail));
                                    residual = Math.Max(residual, onRail | onSurface);
                                }
                                GeoPoint middle = rail.Curve3D.PointAt(0.5);
                                // Alignment is the absolute cosine between the junction and
                                // candidate normals at the rail midpoint: 1 for parallel, 0 for
                                // perpendicular, and the same for either orientation.
                                GeoVector junctionNormal = junction.Surface.GetNormal(junction.Surface.PositionOf(middle)).Normalized;
                                GeoVector candidateNormal = candidate.Surface.GetNormal(candidate.Surface.PositionOf(middle)).Normalized;
                                alignment = Math.Abs(junctionNormal * candidateNormal);
                            } catch {
                                residual = double.MaxValue;
                                alignment = -1d;
                            }
                            bool junctionIsPrimary = rail.PrimaryFace == junction;
                            bool junctionIsSecondary = rail.SecondaryFace == junction;
                            // A free boundary has the junction face on one side and no face on the
                            // other; && binds before ||.
                            bool isFreeBoundary = junctionIsPrimary && rail.SecondaryFace == null || junctionIsSecondary && rail.PrimaryFace == null;
                            // This cylinder probe only writes a trace. Its looser limit is twice
                            // |radius| or localPrecision, whichever is larger, and it does not
                            // affect which support is chosen.
                            if (candidate.Surface is ICylinder && residual <= Math.Max(Math.Abs(radius) * 2d, localPrecision)) {
                                trace?.Invoke("junction boundary cylinder probe support=" + candidate.GetHashCode().ToString()
                                    + " junction=" + junction.GetHashCode().ToString()
                                    + " junctionSurface=" + (junction.Surface?.GetType().Name ?? "null")
                                    + " curve=" + rail.Curve3D.GetType().Name
                                    + " residual=" + residual.ToString("G17")
                                    + " free=" + isFreeBoundary.ToString()
                                    + " owners=" + (rail.PrimaryFace?.GetHashCode().ToString() ?? "null")
                                    + "/" + (rail.SecondaryFace?.GetHashCode().ToString() ?? "null")
                                    + " endpoints=" + rail.Vertex1.Position.ToString()
                                    + "->" + rail.Vertex2.Position.ToString());
                            }
                            // A NaN residual passes this test, but it then fails both the < and ==
                            // comparisons, so it is never chosen.
                            if (!(residual > localPrecision)) {
                                // A candidate counts only for a free-boundary rail with both
                                // vertices present and endpoints farther apart than
                                // localPrecision. This rejects closed and zero-length rails.
                                if (isFreeBoundary && rail.Vertex1 != null && rail.Vertex2 != null && !((rail.Vertex1.Position | rail.Vertex2.Position) <= localPrecision)) {
                                    if (residual < bestResidual || residual == bestResidual && alignment > bestAlignment) {
                                        bestSupport = candidate;
                                        bestResidual = residual;
                                        bestAlignment = alignment;
                                    }
                                }
                            }
                        }
                        // This is the only path in the scan that passes the junction face as
                        // owner, so the rail also gets an entry in
                        // unregisteredJunctionRailOwnersBySupport.
                        if (bestSupport != null) {
                            RegisterJunctionRail(bestSupport, rail, junction);
                            trace?.Invoke("registered exact junction boundary support=" + bestSupport.GetHashCode().ToString()
                                + " surface=" + bestSupport.Surface.GetType().Name
                                + " junction=" + junction.GetHashCode().ToString()
                                + " junctionSurface=" + (junction.Surface?.GetType().Name ?? "null")
                                + " curve=" + rail.Curve3D.GetType().Name
                                + " residual=" + bestResidual.ToString("G17")
                                + " alignment=" + bestAlignment.ToString("G17")
                                + " endpoints=" + rail.Vertex1.Position.ToString()
                                + "->" + rail.Vertex2.Position.ToString()
                                + " owners=" + (rail.PrimaryFace?.GetHashCode().ToString() ?? "null")
                                + "/" + (rail.SecondaryFace?.GetHashCode().ToString() ?? "null"));
                        }
                    }
                }
                TraceStage("junction refresh: face scan completed");
            }
            /// <summary>
            /// Does nothing for a null support or curve, for consumed calculation rails, or for
            /// rails failing IsNonDegenerateRail. The per-support list is created on first use, and
            /// a rail already in it is not added again. For the owner map, the last owner given for
            /// a support and rail wins, and a null owner leaves any existing entry untouched.
            /// </summary>
            internal void RegisterJunctionRail(Face support, Edge rail, Face unregisteredJunctionOwner = null) {
                if (support == null || rail?.Curve3D == null) {
                    return;
                }
                if (IsConsumedCalculationRail(rail)) {
                    trace?.Invoke("ignored consumed calculation rail=" + rail.GetHashCode().ToString());
                    return;
                }
                if (!IsNonDegenerateRail(rail)) {
                    trace?.Invoke("ignored degenerate junction rail=" + rail.GetHashCode().ToString());
                    return;
                }
                List<Edge> rails;
                if (!curvedJunctionRailsBySupport.TryGetValue(support, out rails)) {
                    rails = new List<Edge>();
                    curvedJunctionRailsBySupport[support] = rails;
                }
                if (!rails.Contains(rail)) {
                    rails.Add(rail);
                }
                if (unregisteredJunctionOwner != null) {
                    Dictionary<Edge, Face> owners;
                    if (!unregisteredJunctionRailOwnersBySupport.TryGetValue(support, out owners)) {
                        owners = new Dictionary<Edge, Face>();
                        unregisteredJunctionRailOwnersBySupport[support] = owners;
                    }
                    owners[rail] = unregisteredJunctionOwner;
                }
            }
            /// <summary>
            /// Collects the raw face's vertex positions that lie within endpointTolerance of their
            /// projection onto the support surface. A position within endpointTolerance of one
            /// already collected is merged into it. The method succeeds only with exactly one
            /// distinct touching position; on failure tangentPoint stays at the origin.
            /// </summary>
            internal bool TryGetSingleTangentPoint(Edge selectedEdge, Face rawFace, Face supportFace, out GeoPoint tangentPoint) {
                tangentPoint = GeoPoint.Origin;
                List<GeoPoint> touchingPoints = new List<GeoPoint>();
                foreach (Vertex vertex in rawFace.Vertices) {
                    if (vertex == null) {
                        continue;
                    }
                    GeoPoint position = vertex.Position;
                    GeoPoint projected = supportFace.Surface.PointAt(supportFace.Surface.PositionOf(position));
                    if ((position | projected) > endpointTolerance) {
                        continue;
                    }
                    // Example: three touching vertices, two of them within tolerance of each
                    // other, give two distinct points, so the method returns false.
                    bool alreadyKnown = false;
                    for (int i = 0; i < touchingPoints.Count; i++) {
                        if ((touchingPoints[i] | position) <= endpointTolerance) {
                            alreadyKnown = true;
                            break;
                        }
                    }
                    if (!alreadyKnown) {
                        touchingPoints.Add(position);
                    }
                }
                if (touchingPoints.Count != 1) {
                    return false;
                }
                tangentPoint = touchingPoints[0];
                return true;
            }
            /// <summary>
            /// Requires both mode flags, non-null inputs, a ruled, planar, cylindrical or
            /// linear-extrusion support, and exactly one selected edge on the support. The selected
            /// edge is looked up only among the outer outline edges. Its index is reused on the
            /// clone, so this relies on the clone keeping the same outline order.
            /// </summary>
            internal bool TryBuildDirectSupportReplacement(Edge selectedEdge, Face supportFace, Edge tangentRail, out Face replacementFace) {
                replacementFace = null;
                if (!exactCurvedTopologyMode || !allowCurvedCommonSupport || selectedEdge == null || supportFace == null || tangentRail?.Curve3D == null) {
                    return false;
                }
                if (!(supportFace.Surface is RuledSurface || supportFace.Surface is PlaneSurface || supportFace.Surface is ICylinder || supportFace.Surface is SurfaceOfLinearExtrusion)) {
                    return false;
                }
                // Example: two selected edges on the same plane give a count of 2, and no
                // replacement is built.
                int selectedOnSupport = 0;
                for (int i = 0; i < selectedEdges.Length; i++) {
                    if (selectedEdges[i].PrimaryFace == supportFace || selectedEdges[i].SecondaryFace == supportFace) {
                        selectedOnSupport++;
                    }
                }
                if (selectedOnSupport != 1) {
                    return false;
                }
                Edge[] outlineEdges = supportFace.OutlineEdges;
                int edgeIndex = Array.IndexOf(outlineEdges, selectedEdge);
                if (edgeIndex < 0) {
                    return false;
                }
                Face replacement = supportFace.Clone() as Face;
                if (replacement == null || edgeIndex >= replacement.OutlineEdges.Length) {
                    return false;
                }
                Edge replacedEdge = replacement.OutlineEdges[edgeIndex];
                // Cloning the 2D curves means the later Reverse calls change only these copies,
                // not the curves stored on the edges.
                ICurve2D sourceCurve = replacedEdge.Curve2D(replacement)?.Clone();
                ICurve2D tangentCurve = tangentRail.Curve2D(supportFace)?.Clone();
                ICurve tangentCurve3D = tangentRail.Curve3D.Clone();
                if (sourceCurve == null || tangentCurve == null || tangentCurve3D == null) {
                    return false;
                }
                // The rolling-setback path runs only when setback points exist for both vertices
                // of the selected edge on this support face, and the face has no holes. A failure
                // at any stage is traced with its stage name, and the code falls through to the
                // connector path below.
                if (rollingSetbackPoints != null
                    && rollingSetbackPoints.TryGetValue((supportFace, selectedEdge.Vertex1), out GeoPoint setback1)
                    && rollingSetbackPoints.TryGetValue((supportFace, selectedEdge.Vertex2), out GeoPoint setback2)
                    && supportFace.Area.NumHoles == 0) {
                    string stage = "start";
                    try {
                        stage = "clone-loop";
                        ICurve2D[] outline = replacement.Area.Outline.Segments;
                        List<ICurve2D> loop = new List<ICurve2D>(outline.Length + 2);
                        int matchIndex = -1;
                        double matchDistance = double.MaxValue;
                        // Finds the outline segment whose 3D endpoints best match the selected
                        // edge's vertices in either direction, scoring each direction by its worse
                        // endpoint. Forward distances 1e-6 and 3e-6 against backward 2.0 and 2.0
                        // give a score of 3e-6.
                        for (int i = 0; i < outline.Length; i++) {
                            ICurve2D segment = outline[i].Clone();
                            if (segment == null) {
                                throw new ApplicationException();
                            }
                            loop.Add(segment);
                            GeoPoint segmentStart = replacement.Surface.PointAt(segment.StartPoint);
                            GeoPoint segmentEnd = replacement.Surface.PointAt(segment.EndPoint);
                            double forwardDistance = Math.Max(segmentStart | selectedEdge.Vertex1.Position, segmentEnd | selectedEdge.Vertex2.Position);
                            double backwardDistance = Math.Max(segmentStart | selectedEdge.Vertex2.Position, segmentEnd | selectedEdge.Vertex1.Position);
                            double distance = Math.Min(forwardDistance, backwardDistance);
                            if (distance < matchDistance) {
                                matchDistance = distance;
                                matchIndex = i;
                            }
                        }
                        // The tolerance is the larger of endpointTolerance and |radius|·1e-5, and
                        // the match must lie within four times it. For radius 5 and
                        // endpointTolerance 1e-6 that is 5e-5, so the limit is 2e-4.
                        double tolerance = Math.Max(endpointTolerance, Math.Abs(radius) * 1e-05);
                        if (matchIndex < 0 || matchDistance > tolerance * 4d) {
                            throw new ApplicationException();
                        }
                        ICurve2D matched = loop[matchIndex];
                        stage = "map-selected-endpoints";
                        GeoPoint matchedStart = replacement.Surface.PointAt(matched.StartPoint);
                        GeoPoint matchedEnd = replacement.Surface.PointAt(matched.EndPoint);
                        // Compares summed endpoint distances, so the setback for whichever vertex
                        // lies at the matched segment's start is used as the start setback.
                        bool sameDirection = (matchedStart | selectedEdge.Vertex1.Position) + (matchedEnd | selectedEdge.Vertex2.Position) <= (matchedStart | selectedEdge.Vertex2.Position) + (matchedEnd | selectedEdge.Vertex1.Position);
                        GeoPoint startSetback = sameDirection ? setback1 : setback2;
                        GeoPoint endSetback = sameDirection ? setback2 : setback1;
                        GeoPoint2D startSetbackUv = replacement.Surface.PositionOf(startSetback);
                        GeoPoint2D endSetbackUv = replacement.Surface.PositionOf(endSetback);
                        ICurve2D rollingCurve = tangentCurve.Clone();
                        stage = "orient-tangent";
                        // The tangent copy is reversed if that makes its start lie nearer the
                        // matched segment's start, so the new chain runs in loop order.
                        GeoPoint rollingStart = replacement.Surface.PointAt(rollingCurve.StartPoint);
                        GeoPoint rollingEnd = replacement.Surface.PointAt(rollingCurve.EndPoint);
                        double alignedGap = (matchedStart | rollingStart) + (matchedEnd | rollingEnd);
                        double reversedGap = (matchedStart | rollingEnd) + (matchedEnd | rollingStart);
                        if (reversedGap < alignedGap) {
                            rollingCurve.Reverse();
                        }
                        // Indices wrap around, so the segment before index 0 is the last one and
                        // the one after the last is index 0.
                        int previousIndex = (matchIndex + loop.Count - 1) % loop.Count;
                        int nextIndex = (matchIndex + 1) % loop.Count;
                        ICurve2D previous = loop[previousIndex];
                        ICurve2D next = loop[nextIndex];
                        stage = "position-setbacks";
                        // The setbacks are projected onto the neighbouring segments as parameters
                        // and clamped to [0,1]. The previous segment keeps its part from start to
                        // setback, and the next keeps its part from setback to end.
                        double previousParameter = previous.PositionOf(startSetbackUv);
                        double nextParameter = next.PositionOf(endSetbackUv);
                        if (!double.IsFinite(previousParameter) || !double.IsFinite(nextParameter)) {
                            throw new ApplicationException();
                        }
                        previousParameter = Math.Max(0d, Math.Min(1d, previousParameter));
                        nextParameter = Math.Max(0d, Math.Min(1d, nextParameter));
                        ICurve2D trimmedPrevious = previous.Trim(0d, previousParameter);
                        ICurve2D trimmedNext = next.Trim(nextParameter, 1d);
                        stage = "validate-trimmed-adjacent";
                        // Clamping can leave a trimmed end away from its setback, so both trimmed
                        // ends are checked again against four times the tolerance.
                        if (trimmedPrevious == null || trimmedNext == null || (replacement.Surface.PointAt(trimmedPrevious.EndPoint) | startSetback) > tolerance * 4d || (replacement.Surface.PointAt(trimmedNext.StartPoint) | endSetback) > tolerance * 4d) {
                            throw new ApplicationException();
                        }
                        loop[previousIndex] = trimmedPrevious;
                        loop[nextIndex] = trimmedNext;
                        List<ICurve2D> replacementCurves = new List<ICurve2D>(loop.Count + 2);
                        stage = "build-replacement-curves";
                        // The matched segment becomes three curves in order: a line from the start
                        // setback to the rolling start, the rolling curve, and a line from the
                        // rolling end to the end setback. The loop therefore grows by two, which
                        // matches the list capacity.
                        for (int i = 0; i < loop.Count; i++) {
                            if (i != matchIndex) {
                                replacementCurves.Add(loop[i]);
                            } else {
                                replacementCurves.Add(new Line2D(startSetbackUv, rollingCurve.StartPoint));
                                replacementCurves.Add(rollingCurve);
                                replacementCurves.Add(new Line2D(rollingCurve.EndPoint, endSetbackUv));
                            }
                        }
                        Border border = new Border(replacementCurves.ToArray(), true, true);
                        stage = "make-face";
                        // The face is built on the clone's surface and takes its attributes and
                        // orientation from the original support face.
                        Face rolledFace = Face.MakeFace(replacement.Surface, new SimpleShape(border));
                        if (rolledFace == null) {
                            throw new ApplicationException();
                        }
                        rolledFace.CopyAttributes(supportFace);
                        rolledFace.OrientedOutward = supportFace.OrientedOutward;
                        replacementFace = rolledFace;
                        trace?.Invoke("direct rolling-setback support replacement prepared surface=" + supportFace.Surface.GetType().Name + " edges=" + rolledFace.OutlineEdges.Length.ToString());
                        return true;
                    } catch (Exception ex) {
                        trace?.Invoke("direct rolling-setback support replacement rejected: " + stage + " " + ex.GetType().Name);
                    }
                }
                // The connector path measures endpoint gaps in 3D on the clone's surface and
                // reverses the tangent copy when that lowers the summed gap.
                GeoPoint sourceStart = replacement.Surface.PointAt(sourceCurve.StartPoint);
                GeoPoint sourceEnd = replacement.Surface.PointAt(sourceCurve.EndPoint);
                GeoPoint tangentStart = replacement.Surface.PointAt(tangentCurve.StartPoint);
                GeoPoint tangentEnd = replacement.Surface.PointAt(tangentCurve.EndPoint);
                double gap = (sourceStart | tangentStart) + (sourceEnd | tangentEnd);
                double reversedTangentGap = (sourceStart | tangentEnd) + (sourceEnd | tangentStart);
                if (reversedTangentGap < gap) {
                    tangentCurve.Reverse();
                    tangentStart = replacement.Surface.PointAt(tangentCurve.StartPoint);
                    tangentEnd = replacement.Surface.PointAt(tangentCurve.EndPoint);
                    gap = reversedTangentGap;
                }
                // A NaN or infinite gap is rejected. Otherwise the limit is 3|radius| +
                // 4·endpointTolerance; for radius 2 and endpointTolerance 1e-6 that is 6.000004.
                if (!double.IsFinite(gap) || gap > Math.Abs(radius) * 3d + endpointTolerance * 4d) {
                    return false;
                }
                // The connectors run from source start to tangent start and from tangent end to
                // source end. This keeps the chain connector, rail, connector in the replaced
                // edge's direction.
                ICurve2D startConnector = new Line2D(sourceCurve.StartPoint, tangentCurve.StartPoint);
                ICurve2D endConnector = new Line2D(tangentCurve.EndPoint, sourceCurve.EndPoint);
                Edge startEdge = Edge.MakeEdge(replacement, replacement.Surface, startConnector);
                Edge endEdge = Edge.MakeEdge(replacement, replacement.Surface, endConnector);
                if (startEdge?.Curve3D == null || endEdge?.Curve3D == null) {
                    return false;
                }
                // The forward flag compares the 3D curve's endpoints with the mapped ends of the
                // possibly reversed 2D curve, so the edge's 2D direction agrees with its 3D curve.
                Edge railEdge = new Edge(replacement, tangentCurve3D);
                double forwardGap = (tangentCurve3D.StartPoint | tangentStart) + (tangentCurve3D.EndPoint | tangentEnd);
                double backwardGap = (tangentCurve3D.StartPoint | tangentEnd) + (tangentCurve3D.EndPoint | tangentStart);
                bool forward = forwardGap <= backwardGap;
                railEdge.SetPrimary(replacement, tangentCurve, forward);
                // The rail gets new vertices. The connectors then share those vertices and the
                // replaced edge's own end vertices, which links the three edges into one chain.
                Vertex railStartVertex = new Vertex(tangentCurve3D.StartPoint);
                Vertex railEndVertex = new Vertex(tangentCurve3D.EndPoint);
                railEdge.UseVerticesForce(new Vertex[]{railStartVertex, railEndVertex});
                Vertex railStart = railEdge.StartVertex(replacement);
                Vertex railEnd = railEdge.EndVertex(replacement);
                startEdge.UseVerticesForce(new Vertex[]{replacedEdge.StartVertex(replacement), railStart});
                endEdge.UseVerticesForce(new Vertex[]{railEnd, replacedEdge.EndVertex(replacement)});
                // The three edges take the replaced edge's place in the clone. The replaced edge
                // is then removed from its vertices' edge lists so they no longer refer to it.
                replacement.ReplaceEdge(replacedEdge, new Edge[]{startEdge, railEdge, endEdge}, true);
                replacedEdge.Vertex1?.RemoveEdge(replacedEdge);
                replacedEdge.Vertex2?.RemoveEdge(replacedEdge);
                replacement.CopyAttributes(supportFace);
                replacementFace = replacement;
                trace?.Invoke("direct single-edge support replacement prepared surface=" + supportFace.Surface.GetType().Name + " support=" + supportFace.GetHashCode().ToString() + " source=" + selectedEdge.GetHashCode().ToString() + " sourceEndpoints=" + sourceStart.ToString() + "->" + sourceEnd.ToString() + " tangentEndpoints=" + tangentStart.ToString() + "->" + tangentEnd.ToString() + " edges=" + replacement.OutlineEdges.Length.ToString());
                return true;
            }
        }
    }
}
