/*
 * Checks whether a selection of curves forms closed planar contours, and separately prepares a
 * change that closes small endpoint gaps on copies of the curves. Check splits composed curves
 * into primitives, counts duplicate and partial overlaps, and tests coplanarity. It then merges
 * endpoints that lie within the tolerance into graph nodes and walks each connected group of
 * curves, calling a group closed when each of its nodes joins exactly two curve ends. FormatResult
 * turns that result into localized text. PrepareGapRepair runs Check before and after editing
 * cloned curves, moving line and ellipse ends of mutually unique endpoint pairs onto a common
 * point, and returns replacements only when the second Check shows exactly the expected gain. Both
 * parts find neighbours through the same kind of hashed grid of cells.
 */
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System.Text;
using Path = RalveLin.GeoObject.Path;

namespace RalveLin;

public static class ClosedContourCheckOperations
{
    /// <summary>
    /// A suggested gap size, one hundredth of MaximumRepairGap.
    /// </summary>
    public const double DefaultRepairGap = 0.01;
    /// <summary>
    /// PrepareGapRepair returns the selection unchanged for any gap above this value, and also for
    /// gaps that are not finite or not above Precision.eps.
    /// </summary>
    public const double MaximumRepairGap = 1.0;

    public static ClosedContourCheckResult Check(GeoObjectList selection, double tolerance)
    {
        // A non-finite, zero or negative tolerance falls back to Precision.eps, so the grid below
        // never gets a cell size of zero or NaN.
        tolerance = double.IsFinite(tolerance) && tolerance > 0 ? tolerance : Precision.eps;
        ClosedContourCheckResult result = new ClosedContourCheckResult
        {
            SelectedObjectCount = selection?.Count ?? 0,
            Tolerance = tolerance
        };
        // Null or empty selections return before any curve is inspected.
        if (selection == null || selection.Count == 0) return result;

        List<ICurve> curves = new List<ICurve>();
        for (int i = 0; i < selection.Count; ++i)
        {
            // Objects that are not curves are counted and skipped; each curve object may expand to
            // several primitives in FlattenCurve.
            if (selection[i] is not ICurve curve) { ++result.UnsupportedObjectCount; continue; }
            ++result.CurveObjectCount;
            FlattenCurve(curve, curves, result, 0);
        }

        result.PrimitiveCurveCount = curves.Count;
        if (curves.Count == 0) return result;

        // Overlaps are searched on the flattened primitives before closed and degenerate ones are
        // filtered out below; the search leaves out singular curves by itself.
        FindContourOverlaps(curves, tolerance, result);
        try
        {
            // Any exception from the plane search counts as non-planar instead of aborting the
            // check.
            result.IsCoplanar = Curves.GetCommonPlane(curves, out Plane plane);
            if (result.IsCoplanar)
            {
                result.CommonPlane = plane;
                result.HasCommonPlane = true;
            }
            // lines all on one line lie in a plane too, though no common plane is found for them
            else result.IsCoplanar = OnOneLine(curves);
        }
        catch { result.IsCoplanar = false; }

        List<ICurve> finiteCurves = new List<ICurve>();
        for (int i = 0; i < curves.Count; ++i)
        {
            ICurve curve = curves[i];
            // Singular curves and curves with non-finite ends are set aside as degenerate, which
            // also keeps NaN and infinity out of the grid keys.
            if (curve == null || curve.IsSingular || !IsFinite(curve.StartPoint) || !IsFinite(curve.EndPoint))
            { ++result.DegenerateCurveCount; continue; }
            // A primitive that closes on itself counts as one closed contour and takes no part in
            // the endpoint graph.
            if (curve.IsClosed) { ++result.ClosedContourCount; continue; }
            finiteCurves.Add(curve);
        }

        if (finiteCurves.Count == 0)
        {
            result.ContourCount = result.ClosedContourCount;
            return result;
        }

        // Ein Koordinaten-Ursprung reduziert die numerische Quantisierung. Das Ergebnis
        // hängt nur von relativen Abständen innerhalb der Toleranz ab.
        GeoPoint origin = finiteCurves[0].StartPoint;
        // Grid cells are one tolerance wide and measured from the origin above, so FindOrAddNode
        // needs to scan only the 27 cells around a point's own cell.
        Dictionary<GridKey, List<int>> grid = new Dictionary<GridKey, List<int>>();
        List<EndpointNode> nodes = new List<EndpointNode>();
        List<SegmentEdge> edges = new List<SegmentEdge>(finiteCurves.Count);

        for (int i = 0; i < finiteCurves.Count; ++i)
        {
            // Each open primitive becomes one edge between two nodes, and an end within tolerance
            // of an existing node reuses that node. If both ends of one curve land on the same
            // node, the edge is listed twice at that node, giving it degree two, so a curve whose
            // own gap is below tolerance counts as a closed contour.
            int startNode = FindOrAddNode(finiteCurves[i].StartPoint, origin, tolerance, grid, nodes);
            int endNode = FindOrAddNode(finiteCurves[i].EndPoint, origin, tolerance, grid, nodes);
            int edge = edges.Count;
            edges.Add(new SegmentEdge(startNode, endNode));
            nodes[startNode].IncidentEdges.Add(edge);
            nodes[endNode].IncidentEdges.Add(edge);
        }

        bool[] visitedEdges = new bool[edges.Count];
        Queue<int> pendingEdges = new Queue<int>();
        HashSet<int> componentNodes = new HashSet<int>();

        // Breadth-first walk over edges: each unvisited edge seeds one connected component, and
        // every edge reached through a shared node joins it.
        for (int start = 0; start < edges.Count; ++start)
        {
            if (visitedEdges[start]) continue;
            pendingEdges.Enqueue(start);
            componentNodes.Clear();

            while (pendingEdges.Count > 0)
            {
                int edgeIndex = pendingEdges.Dequeue();
                // An edge can be queued more than once before it is dequeued, so the visited flag
                // is checked again here.
                if (visitedEdges[edgeIndex]) continue;
                visitedEdges[edgeIndex] = true;
                SegmentEdge edge = edges[edgeIndex];
                componentNodes.Add(edge.StartNode);
                componentNodes.Add(edge.EndNode);
                EnqueueIncidentEdges(edge.StartNode, nodes, visitedEdges, pendingEdges);
                EnqueueIncidentEdges(edge.EndNode, nodes, visitedEdges, pendingEdges);
            }

            // A component is closed only when each of its nodes joins exactly two curve ends.
            // Example: three lines forming a triangle give three nodes of degree two; without one
            // of the lines, the two nodes it touched drop to degree one, giving two dangling ends
            // and one open contour. A node where three ends meet counts as a branch point.
            bool closed = componentNodes.Count > 0;
            foreach (int nodeIndex in componentNodes)
            {
                int degree = nodes[nodeIndex].IncidentEdges.Count;
                if (degree == 2) continue;

                closed = false;
                // Every node with another degree is reported as a problem point, so one open
                // component can add several.
                result.AddProblemPoint(nodes[nodeIndex].Point);
                if (degree == 1) ++result.DanglingEndpointCount;
                else ++result.BranchPointCount;
            }

            if (closed) ++result.ClosedContourCount;
            else ++result.OpenContourCount;
        }

        result.ContourCount = result.ClosedContourCount + result.OpenContourCount;
        return result;
    }

    /// <summary>
    /// Picks one headline by priority: no curves first, then non-planar, all closed, overlaps, and
    /// otherwise open contours. The count summary follows in every case.
    /// </summary>
    public static string FormatResult(ClosedContourCheckResult result)
    {
        if (result == null) return StringTable.GetString("ClosedContourCheck.Result.NoCurves");

        StringBuilder builder = new StringBuilder();
        if (result.CurveObjectCount == 0 || result.PrimitiveCurveCount == 0)
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.NoCurves"));
        else if (!result.IsCoplanar)
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.NonPlanar"));
        else if (result.IsAllClosed)
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.AllClosed"));
        else if (result.OverlapPairCount > 0)
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.OverlapFound"));
        else
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.OpenFound"));

        builder.AppendLine();
        builder.AppendLine();
        // The tolerance is formatted with six significant digits in the current culture and passed
        // after the eight counts.
        builder.Append(StringTable.GetFormattedString("ClosedContourCheck.Result.Summary",
            result.SelectedObjectCount,
            result.CurveObjectCount,
            result.PrimitiveCurveCount,
            result.ContourCount,
            result.ClosedContourCount,
            result.OpenContourCount,
            result.DanglingEndpointCount,
            result.BranchPointCount,
            result.Tolerance.ToString("G6", System.Globalization.CultureInfo.CurrentCulture)));
        builder.AppendLine();
        builder.Append(StringTable.GetFormattedString("ClosedContourCheck.Result.Overlaps",
            result.DuplicatePairCount, result.PartialOverlapPairCount));
        if (result.OverlapPairCount > 0)
        {
            builder.AppendLine();
            builder.Append(StringTable.GetString("ClosedContourCheck.Result.OverlapHighlight"));
        }

        // Non-curve objects and degenerate curves are reported together, so the user can see what
        // the counts above left out.
        if (result.UnsupportedObjectCount > 0 || result.DegenerateCurveCount > 0)
        {
            builder.AppendLine();
            builder.AppendLine();
            builder.Append(StringTable.GetFormattedString("ClosedContourCheck.Result.Ignored",
                result.UnsupportedObjectCount,
                result.DegenerateCurveCount));
        }

        if (result.ProblemPoints.Count > 0)
        {
            builder.AppendLine();
            builder.AppendLine();
            builder.Append(StringTable.GetFormattedString("ClosedContourCheck.Result.Markers",
                result.ProblemPoints.Count));
        }

        return builder.ToString();
    }

    /// <summary>
    /// Recursively replaces composed curves by their sub-curves so that the graph sees only
    /// primitive pieces. Past depth 32 the recursion stops, and both that case and any exception
    /// count the curve as degenerate instead of failing the whole check. A composed curve with no
    /// sub-curves is kept as a single primitive.
    /// </summary>
    private static void FlattenCurve(ICurve curve, List<ICurve> destination,
        ClosedContourCheckResult result, int depth)
    {
        if (curve == null) return;
        if (depth > 32) { ++result.DegenerateCurveCount; return; }
        try
        {
            if (curve.IsComposed)
            {
                ICurve[] subCurves = curve.SubCurves;
                if (subCurves != null && subCurves.Length != 0)
                {
                    for (int i = 0; i < subCurves.Length; ++i)
                        FlattenCurve(subCurves[i], destination, result, depth + 1);
                    return;
                }
            }
            destination.Add(curve);
        }
        catch { ++result.DegenerateCurveCount; }
    }

    /// <summary>Schließt kleine Endpunktlücken an beliebig komponierten, aber komplanaren Auswahlen.</summary>
    public static ContourGapRepairResult PrepareGapRepair(Model model, GeoObjectList selection,
        double maximumGap, Func<IGeoObject, bool> canEdit = null)
    {
        // The default result hands back a copy of the selection with nothing consumed or replaced;
        // each early return below leaves it that way.
        ContourGapRepairResult result = new ContourGapRepairResult
        {
            ResultSelection = selection == null ? new GeoObjectList() : new GeoObjectList((IGeoObject[])selection)
        };
        // A missing model or selection and any gap outside the range above Precision.eps up to
        // MaximumRepairGap are rejected before any cloning.
        if (model == null || selection == null || !double.IsFinite(maximumGap) ||
            maximumGap <= Precision.eps || maximumGap > MaximumRepairGap)
            return result;

        // The baseline uses the smallest tolerance, so only exactly touching ends count as joined.
        // A repair is tried only on a planar selection without degenerate pieces and with at least
        // two dangling ends, since one closed gap removes two of them.
        ClosedContourCheckResult before = Check(selection, Precision.eps);
        if (!before.IsCoplanar || before.DegenerateCurveCount != 0 || before.DanglingEndpointCount < 2)
            return result;

        Dictionary<IGeoObject, IGeoObject> originals = new Dictionary<IGeoObject, IGeoObject>();
        List<RepairLeaf> leaves = new List<RepairLeaf>();

        try
        {
            foreach (IGeoObject item in selection)
            {
                // Duplicate entries in the selection are cloned once. All edits below go to these
                // clones; the selected objects themselves are not changed.
                if (item is not ICurve || originals.ContainsKey(item)) continue;
                // Curves not owned by the model, hidden, on a locked layer or rejected by canEdit
                // still take part in the matching as leaves, but their ends are not moved.
                bool editable = ReferenceEquals(item.Owner, model) && item.IsVisible && item.Layer?.Locked != true &&
                                (canEdit == null || canEdit(item));
                IGeoObject copy = item.Clone();
                originals.Add(item, copy);
                CollectRepairLeaves((ICurve)copy, item, editable, leaves, 0);
            }

            List<RepairEndpoint> endpoints = new List<RepairEndpoint>();
            foreach (RepairLeaf leaf in leaves)
            {
                // Closed and singular leaves have no free ends to join.
                if (leaf.Curve.IsClosed || leaf.Curve.IsSingular) continue;
                endpoints.Add(new RepairEndpoint { Leaf = leaf, Start = true, Point = leaf.Curve.StartPoint });
                endpoints.Add(new RepairEndpoint { Leaf = leaf, Start = false, Point = leaf.Curve.EndPoint });
            }
            if (endpoints.Count < 2) return result;

            GeoPoint origin = endpoints[0].Point;
            Dictionary<GridKey, List<int>> grid = new Dictionary<GridKey, List<int>>();
            // Endpoints are filed in cells one maximumGap wide, so every endpoint within
            // maximumGap of another lies in one of the 27 cells around that one's own cell. A
            // non-finite endpoint aborts the repair.
            for (int i = 0; i < endpoints.Count; ++i)
            {
                if (!IsFinite(endpoints[i].Point)) return result;
                GridKey key = ToGridKey(endpoints[i].Point, origin, maximumGap);
                if (!grid.TryGetValue(key, out List<int> values)) grid[key] = values = new List<int>();
                values.Add(i);
            }

            // partner[i] stays -1 unless endpoint i has exactly one other endpoint within
            // maximumGap and none at Precision.eps or closer. Example with maximumGap 0.01: two
            // ends 0.004 apart choose each other; a third end within 0.01 of one of them raises
            // that end's count to two, so no mutual pair forms with it. An end that already
            // touches another is taken as joined and left alone.
            int[] partner = Enumerable.Repeat(-1, endpoints.Count).ToArray();
            for (int i = 0; i < endpoints.Count; ++i)
            {
                GridKey key = ToGridKey(endpoints[i].Point, origin, maximumGap);
                int count = 0, candidate = -1;
                bool ambiguous = false;
                for (long dx = -1; dx <= 1; ++dx)
                    for (long dy = -1; dy <= 1; ++dy)
                        for (long dz = -1; dz <= 1; ++dz)
                        {
                            if (!grid.TryGetValue(new GridKey(key.X + dx, key.Y + dy, key.Z + dz), out List<int> values)) continue;
                            foreach (int other in values)
                            {
                                if (i == other) continue;
                                double gap = endpoints[i].Point | endpoints[other].Point;
                                if (gap > maximumGap) continue;
                                ambiguous |= gap <= Precision.eps;
                                ++count;
                                candidate = other;
                            }
                        }
                if (!ambiguous && count == 1) partner[i] = candidate;
            }

            HashSet<IGeoObject> repairedSources = new HashSet<IGeoObject>();
            int connected = 0;
            // Only mutual pairs are handled, and each pair once, from its lower index. Both ends
            // must be editable, lie on different leaves and have a single target point.
            for (int i = 0; i < endpoints.Count; ++i)
            {
                int j = partner[i];
                if (j <= i || partner[j] != i) continue;
                RepairEndpoint a = endpoints[i], b = endpoints[j];
                if (!a.Leaf.Editable || !b.Leaf.Editable || ReferenceEquals(a.Leaf, b.Leaf) ||
                    !TryRepairTarget(a, b, maximumGap, out GeoPoint target)) continue;

                // Preflight als Kette ausführen: keine partielle Veränderung bei verworfenen Kandidaten.
                if (!CanSetRepairEndpoint(a, target, maximumGap) || !CanSetRepairEndpoint(b, target, maximumGap)) continue;
                // Ends already lying on the target stay as they are. A leaf other than a line or
                // ellipse can pass the preflight only in that case, so it is skipped too.
                foreach (RepairEndpoint repair in new[] { a, b })
                {
                    ICurve curve = repair.Leaf.Curve;
                    if ((curve is not Line && curve is not Ellipse) ||
                        ((repair.Start ? curve.StartPoint : curve.EndPoint) | target) <= 0.0) continue;

                    repair.Leaf.SetPoint(repair.Start, target);
                    // The selected object is recorded, not the leaf, so a polyline or path with
                    // several moved ends is replaced once.
                    repairedSources.Add(repair.Leaf.Source);
                }
                ++connected;
            }

            if (connected == 0) return result;

            // The candidate selection keeps the original order and swaps in the edited clone only
            // for changed objects; a clone without valid data abandons the whole repair.
            GeoObjectList repairedSelection = new GeoObjectList();
            foreach (IGeoObject item in selection)
            {
                if (repairedSources.Contains(item))
                {
                    IGeoObject clone = originals[item];
                    if (!clone.HasValidData()) return result;
                    repairedSelection.Add(clone);
                }
                else repairedSelection.Add(item);
            }

            // Endgültige Prüfung mit unveränderter Toleranz; sonst wird nichts verändert.
            ClosedContourCheckResult finalAnalysis = Check(repairedSelection, Precision.eps);
            // The edit is accepted only if the selection is still planar with no degenerate
            // pieces, has no more overlaps and the same branch points as before, and each
            // connection removed exactly two dangling ends. Example: four dangling ends before and
            // two connections require zero after; any other count returns the selection unchanged.
            if (!finalAnalysis.IsCoplanar || finalAnalysis.DegenerateCurveCount != 0 ||
                finalAnalysis.OverlapPairCount > before.OverlapPairCount ||
                finalAnalysis.BranchPointCount != before.BranchPointCount ||
                finalAnalysis.DanglingEndpointCount != before.DanglingEndpointCount - 2 * connected) return result;

            // Remove makes each changed object appear once in ConsumedObjects, added together with
            // its clone in ReplacementObjects, even if it occurs twice in the selection.
            foreach (IGeoObject item in selection)
                if (repairedSources.Remove(item)) { result.ConsumedObjects.Add(item); result.ReplacementObjects.Add(originals[item]); }
            result.ResultSelection = repairedSelection;
            result.ConnectedGapCount = connected;
        }
        catch
        {
            // Any exception, including the depth limit in CollectRepairLeaves, yields a result
            // holding a copy of the selection and no changes.
            return new ContourGapRepairResult { ResultSelection = new GeoObjectList((IGeoObject[])selection) };
        }

        return result;
    }

    /// <summary>
    /// Breaks a cloned curve into leaves whose ends can be moved. Paths pass their editable flag
    /// down to their parts; each polyline segment becomes a leaf whose setter moves both the
    /// polyline vertex and the segment; other composed curves are walked with editing switched off;
    /// any remaining curve is a leaf that sets its own ends. Nesting deeper than 32 throws, and
    /// PrepareGapRepair catches it.
    /// </summary>
    private static void CollectRepairLeaves(ICurve curve, IGeoObject source, bool editable,
        List<RepairLeaf> leaves, int depth)
    {
        if (depth > 32) throw new InvalidOperationException("Nested curve depth");
        if (curve is Path)
        {
            foreach (ICurve sub in curve.SubCurves)
                CollectRepairLeaves(sub, source, editable, leaves, depth + 1);
            return;
        }

        if (curve is Polyline polyline)
        {
            ICurve[] pieces = curve.SubCurves;
            for (int i = 0; i < pieces.Length; ++i)
            {
                // Segment i runs from vertex i to vertex i + 1; the modulo maps an end index equal
                // to PointCount back to vertex 0.
                int start = i, end = (i + 1) % polyline.PointCount;
                ICurve segment = pieces[i];
                leaves.Add(new RepairLeaf
                {
                    Curve = segment, Source = source, Editable = editable,
                    SetPoint = (bool first, GeoPoint point) =>
                    { polyline.SetPoint(first ? start : end, point); if (first) segment.StartPoint = point; else segment.EndPoint = point; }
                });
            }
        }
        else if (curve.IsComposed)
        {
            foreach (ICurve sub in curve.SubCurves) CollectRepairLeaves(sub, source, false, leaves, depth + 1);
        }
        else leaves.Add(new RepairLeaf
        { Curve = curve, Source = source, Editable = editable,
          SetPoint = (bool first, GeoPoint point) => { if (first) curve.StartPoint = point; else curve.EndPoint = point; } });
    }

    /// <summary>
    /// Tries the move on a copy of the leaf and accepts it only if the curve stays open and
    /// non-singular, stays longer than Precision.eps, changes length by at most twice maximumGap,
    /// keeps its other end in place and puts the moved end on the target, both within
    /// Precision.eps. Example: with maximumGap 0.01, moving a line end by 0.006 changes the line's
    /// length by at most 0.006, inside the limit of 0.02. An end exactly on the target passes
    /// without a probe.
    /// </summary>
    private static bool CanSetRepairEndpoint(RepairEndpoint endpoint, GeoPoint target, double maximumGap)
    {
        ICurve curve = endpoint.Leaf.Curve;
        GeoPoint current = endpoint.Start ? curve.StartPoint : curve.EndPoint;
        // Ein schon auf dem Ziel liegender Endpunkt wird nicht verändert.
        if ((current | target) == 0.0) return true;
        if (curve is not Line && curve is not Ellipse) return false;
        ICurve probe = curve.Clone();
        double original = probe.Length;
        // The other end is read before the move, so the check below can tell whether setting one
        // end shifted the other.
        GeoPoint otherEnd = endpoint.Start ? probe.EndPoint : probe.StartPoint;
        if (endpoint.Start) probe.StartPoint = target; else probe.EndPoint = target;
        return !probe.IsClosed && !probe.IsSingular && probe.Length > Precision.eps &&
            Math.Abs(probe.Length - original) <= 2.0 * maximumGap &&
            ((endpoint.Start ? probe.EndPoint : probe.StartPoint) | otherEnd) <= Precision.eps &&
            ((endpoint.Start ? probe.StartPoint : probe.EndPoint) | target) <= Precision.eps;
    }

    /// <summary>Ermittelt einen eindeutigen Stetigkeitspunkt.</summary>
    private static bool TryRepairTarget(RepairEndpoint a, RepairEndpoint b, double maximumGap, out GeoPoint target)
    {
        target = GeoPoint.Origin;
        ICurve first = a.Leaf.Curve, second = b.Leaf.Curve;
        // Both pieces must share a plane, or be lines on one common line, before any target is
        // sought.
        if (!Curves.GetCommonPlane(first, second, out Plane _) && !OnOneLine(new[] { first, second })) return false;

        if (first is Line || first is Ellipse)
        {
            if (second is Line || second is Ellipse)
            {
                // Ellipse arcs are widened to full ellipses on clones, so an intersection just
                // beyond an arc's end, where the gap lies, is still found.
                ICurve curveA = first.Clone(), curveB = second.Clone();
                if (curveA is Ellipse a0) a0.SweepParameter = 2.0 * Math.PI;
                if (curveB is Ellipse b0) b0.SweepParameter = 2.0 * Math.PI;
                // Two arcs of the same full ellipse take b's endpoint as target, so only a's end
                // moves.
                if (first is Ellipse && second is Ellipse && Curves.SameGeometry(curveA, curveB, Precision.eps, out _))
                { target = b.Point; return true; }
                Curves.Intersect(curveA, curveB, out _, out _, out GeoPoint[] candidates);
                List<GeoPoint> unique = new List<GeoPoint>();
                foreach (GeoPoint point in candidates)
                {
                    // Only intersections within maximumGap of both ends count, and a point within
                    // Precision.eps of a kept one is merged with it. One point becomes the target;
                    // several make the choice unclear and the pair is skipped; none falls through
                    // to the rules below.
                    if ((point | a.Point) > maximumGap || (point | b.Point) > maximumGap || unique.Any(p => (p | point) <= Precision.eps)) continue;
                    unique.Add(point);
                }
                if (unique.Count == 1) { target = unique[0]; return true; }
                if (unique.Count > 1) return false;
            }
        }

        // Without a single usable intersection, two lines meet at a point built from both ends,
        // and a line paired with any other curve takes that curve's end so that only the line
        // moves; all other pairs fail.
        if (first is Line && second is Line) { target = new GeoPoint(a.Point, b.Point); return true; }
        if (first is Line) { target = b.Point; return true; }
        if (second is Line) { target = a.Point; return true; }
        return false;
    }

    /// <summary>Lines that all lie on one line: they lie in every plane through it, though none is their common plane.</summary>
    private static bool OnOneLine(IEnumerable<ICurve> curves)
    {
        // Any curve other than a line makes the answer false; otherwise all endpoints go to
        // Plane.FromPoints, and its isLinear flag is the answer.
        if (!curves.All(c => c is Line)) return false;
        Plane.FromPoints(curves.SelectMany(c => new[] { c.StartPoint, c.EndPoint }).ToArray(), out _, out bool isLinear);
        return isLinear;
    }

    private static int FindOrAddNode(GeoPoint point, GeoPoint origin, double tolerance,
        Dictionary<GridKey, List<int>> grid, List<EndpointNode> nodes)
    {
        // A point within tolerance of a node lies at most one cell away on each axis, so the 27
        // surrounding cells hold every candidate. Example with tolerance 0.01: offsets 0.025 and
        // 0.034 fall in cells 2 and 3, yet they are 0.009 apart and merge.
        GridKey key = ToGridKey(point, origin, tolerance);
        int nearest = -1;
        double nearestDistance = double.MaxValue;

        for (long dx = -1; dx <= 1; ++dx)
            for (long dy = -1; dy <= 1; ++dy)
                for (long dz = -1; dz <= 1; ++dz)
                {
                    GridKey neighbor = new GridKey(key.X + dx, key.Y + dy, key.Z + dz);
                    if (!grid.TryGetValue(neighbor, out List<int> indices)) continue;
                    for (int n = 0; n < indices.Count; ++n)
                    {
                        int candidate = indices[n];
                        double d = Geometry.Dist(nodes[candidate].Point, point);
                        // The closest node within tolerance wins. A node keeps the position of the
                        // first point that created it, so later points are measured against that
                        // point, not against an average.
                        if (d <= tolerance && d < nearestDistance) { nearest = candidate; nearestDistance = d; }
                    }
                }

        if (nearest >= 0) return nearest;

        // A new node is filed under its own cell only; neighbours find it through their 27-cell
        // scan.
        int added = nodes.Count;
        nodes.Add(new EndpointNode(point));
        if (!grid.TryGetValue(key, out List<int> values)) { values = new List<int>(); grid.Add(key, values); }
        values.Add(added);
        return added;
    }

    private static GridKey ToGridKey(GeoPoint point, GeoPoint origin, double cellSize)
    {
        return new GridKey(ToCell(point.x - origin.x, cellSize),
                           ToCell(point.y - origin.y, cellSize),
                           ToCell(point.z - origin.z, cellSize));
    }

    /// <summary>
    /// Cell indices are clamped two short of the long limits, so adding or subtracting one in the
    /// neighbour scans cannot overflow.
    /// </summary>
    private static long ToCell(double value, double cellSize)
    {
        double cell = Math.Floor(value / cellSize);
        if (cell <= long.MinValue) return long.MinValue + 2;
        if (cell >= long.MaxValue) return long.MaxValue - 2;
        return (long)cell;
    }

    private static void EnqueueIncidentEdges(int nodeIndex, List<EndpointNode> nodes,
        bool[] visitedEdges, Queue<int> pendingEdges)
    {
        List<int> incident = nodes[nodeIndex].IncidentEdges;
        for (int i = 0; i < incident.Count; ++i)
            if (!visitedEdges[incident[i]]) pendingEdges.Enqueue(incident[i]);
    }

    private static bool IsFinite(GeoPoint point)
    {
        return double.IsFinite(point.x) && double.IsFinite(point.y) && double.IsFinite(point.z);
    }

    /// <summary>
    /// Counts pairs of primitives that are duplicates or share a stretch, and stores copies of the
    /// shared parts in the result's overlapCurves for highlighting. Candidate pairs come from a
    /// sweep: extents are sorted by their low bound on the axis with the largest spread, so the
    /// inner loop can stop at the first extent that starts beyond the current one's high bound plus
    /// tolerance, since all later ones start even further on.
    /// </summary>
    private static void FindContourOverlaps(List<ICurve> curves, double tolerance,
        ClosedContourCheckResult result)
    {
        var items = new List<(ICurve, BoundingCube)>();
        foreach (ICurve curve in curves)
            try
            {
                // Singular curves, curves without valid data and curves whose extent throws are
                // left out of the overlap search.
                if (curve is IGeoObject o && !curve.IsSingular && o.HasValidData()) items.Add((curve, o.GetExtent(0.0)));
            }
            catch { }
        if (items.Count < 2) return;

        double dx = items.Max(c => c.Item2.Xmax) - items.Min(c => c.Item2.Xmin);
        double dy = items.Max(c => c.Item2.Ymax) - items.Min(c => c.Item2.Ymin);
        double dz = items.Max(c => c.Item2.Zmax) - items.Min(c => c.Item2.Zmin);
        int axis = dx >= dy && dx >= dz ? 0 : dy >= dz ? 1 : 2;
        Func<BoundingCube, double> low = b => axis == 0 ? b.Xmin : axis == 1 ? b.Ymin : b.Zmin;
        Func<BoundingCube, double> high = b => axis == 0 ? b.Xmax : axis == 1 ? b.Ymax : b.Zmax;
        items.Sort((a, b) => low(a.Item2).CompareTo(low(b.Item2)));

        for (int i = 0; i < items.Count; ++i)
            for (int k = i + 1; k < items.Count; ++k)
            {
                var a = items[i]; var b = items[k];
                if (low(b.Item2) > high(a.Item2) + tolerance) break;
                // Extents are then compared on all three axes with tolerance added, skipping pairs
                // that meet only along the sweep axis.
                if (a.Item2.Xmax + tolerance < b.Item2.Xmin || b.Item2.Xmax + tolerance < a.Item2.Xmin ||
                    a.Item2.Ymax + tolerance < b.Item2.Ymin || b.Item2.Ymax + tolerance < a.Item2.Ymin ||
                    a.Item2.Zmax + tolerance < b.Item2.Zmin || b.Item2.Zmax + tolerance < a.Item2.Zmin) continue;
                try
                {
                    ICurve first = a.Item1.Clone(), second = b.Item1.Clone();
                    bool orientation;
                    // Curves of the same shape within tolerance count as one duplicate pair, with
                    // a single copy stored.
                    if (Curves.SameGeometry(first, second, tolerance, out orientation))
                    {
                        ++result.DuplicatePairCount;
                        result.overlapCurves.Add(first);
                        continue;
                    }
                    List<ICurve> shared = new List<ICurve>();

                    // Kreisabschnitte können auch bei wechselndem Startpunkt gleichzeitig anfangen oder
                    // aufhören. Die gemeinsame Teilmenge wird daher mit für das Original gültigem
                    // Kreisparameter geclippt statt an Clone-interne Kappen gebunden zu sein.
                    if (first is Ellipse firstEllipse && second is Ellipse secondEllipse)
                    {
                        Ellipse comparableFirst = (Ellipse)firstEllipse.Clone();
                        Ellipse comparableSecond = (Ellipse)secondEllipse.Clone();
                        comparableFirst.SweepParameter = comparableSecond.SweepParameter = 2.0 * Math.PI;
                        // Arcs are compared on their full ellipses first; arcs on different
                        // ellipses share no stretch here.
                        if (!Curves.SameGeometry(comparableFirst, comparableSecond, tolerance, out _)) continue;

                        // The first arc's parameter range 0..1 is split at the positions of the
                        // second arc's ends, and on a closed first ellipse each position is
                        // wrapped into 0..1. Example: if the second arc's ends fall at 0.25 and
                        // 0.6 on the first, the pieces are 0..0.25, 0.25..0.6 and 0.6..1.
                        List<double> intervals = new List<double> { 0.0, 1.0 };
                        foreach (GeoPoint point in new[] { secondEllipse.StartPoint, secondEllipse.EndPoint })
                        {
                            double parameter = firstEllipse.PositionOf(point);
                            if (firstEllipse.IsClosed) parameter -= Math.Floor(parameter);
                            if (parameter > 1e-12 && parameter < 1.0 - 1e-12 &&
                                !intervals.Any(existing => Math.Abs(existing - parameter) < 1e-12)) intervals.Add(parameter);
                        }
                        intervals.Sort();
                        for (int n = 0; n < intervals.Count - 1; ++n)
                        {
                            // Each piece's midpoint decides it: the midpoint must fall inside the
                            // second arc's range, unless that arc is closed, and lie on it within
                            // tolerance.
                            GeoPoint midpoint = firstEllipse.PointAt((intervals[n] + intervals[n + 1]) / 2.0);
                            double parameterInB = secondEllipse.PositionOf(midpoint);
                            if (!secondEllipse.IsClosed && (parameterInB < 0.0 || parameterInB > 1.0)) continue;
                            if ((secondEllipse.PointAt(parameterInB) | midpoint) > tolerance) continue;
                            ICurve portion = (ICurve)firstEllipse.Clone();
                            portion.Trim(intervals[n], intervals[n + 1]);
                            // Pieces not longer than tolerance are dropped, so arcs that only
                            // touch at their ends do not count as overlapping.
                            if (portion.Length > tolerance) shared.Add(portion);
                        }
                    }
                    else if (Curves.Overlapping(first, second, tolerance, out double p0, out double p1,
                                                out _, out _))
                    {
                        // The shared range is clamped to the first curve's range 0..1 whichever
                        // order the parameters come in; a width of 1e-12 or less is no overlap.
                        double lower = Math.Clamp(Math.Min(p0, p1), 0.0, 1.0);
                        double upper = Math.Clamp(Math.Max(p0, p1), 0.0, 1.0);
                        if (upper - lower <= 1e-12) continue;
                        ICurve portion = first.Clone();
                        portion.Trim(lower, upper);
                        if (portion.Length > tolerance) shared.Add(portion);
                    }

                    if (shared.Count == 0) continue;
                    // A pair counts once as a partial overlap, however many shared pieces it has.
                    ++result.PartialOverlapPairCount;
                    result.overlapCurves.AddRange(shared);
                }
                catch { }
            }
    }

    /// <summary>
    /// Cell coordinates with value equality and a combined hash, used as dictionary keys in both
    /// grids.
    /// </summary>
    private readonly struct GridKey : IEquatable<GridKey>
    {
        internal GridKey(long x, long y, long z) { X = x; Y = y; Z = z; }
        internal long X { get; }
        internal long Y { get; }
        internal long Z { get; }
        public bool Equals(GridKey other) { return X == other.X && Y == other.Y && Z == other.Z; }
        public override bool Equals(object obj) { return obj is GridKey other && Equals(other); }
        public override int GetHashCode() { return HashCode.Combine(X, Y, Z); }
    }

    /// <summary>
    /// A movable piece of a cloned selection item: Curve is the piece, Source is the selected
    /// object it came from, and SetPoint moves its start when given true or its end when given
    /// false.
    /// </summary>
    private sealed class RepairLeaf
    {
        internal ICurve Curve; internal IGeoObject Source; internal bool Editable;
        internal Action<bool, GeoPoint> SetPoint;
    }
    /// <summary>
    /// One free end of a leaf: Start tells which end, and Point is its position when it was
    /// collected.
    /// </summary>
    private sealed class RepairEndpoint
    { internal RepairLeaf Leaf; internal bool Start; internal GeoPoint Point; }

    /// <summary>
    /// A merged endpoint position with the indices of the edges ending there; an edge whose both
    /// ends merged into this node is listed twice.
    /// </summary>
    private sealed class EndpointNode
    {
        internal EndpointNode(GeoPoint point)
        {
            Point = point;
            IncidentEdges = new List<int>();
        }

        internal GeoPoint Point { get; }
        internal List<int> IncidentEdges { get; }
    }

    /// <summary>
    /// One open primitive in the endpoint graph, given as the indices of its start and end nodes.
    /// </summary>
    private readonly struct SegmentEdge
    {
        internal SegmentEdge(int startNode, int endNode)
        {
            StartNode = startNode;
            EndNode = endNode;
        }

        internal int StartNode { get; }
        internal int EndNode { get; }
    }
}
