/*
 * Sews an array of faces into one closed Shell and returns null whenever a step cannot complete.
 * gpc first cuts edge links to faces outside the array and collapses degenerate pole edges. It
 * then fetches the boundaries still to be sewn from gsy and may split them where endpoints of
 * other boundaries lie on them. Next it regroups loose planar boundaries, may swap a four-sided
 * toroidal junction face for a fan of triangular patches (restarting gpc), and greedily pairs
 * boundaries into shared edges. Last, it repairs and strictly validates every face's loops. The
 * scope fields are written by gpc and read by the helper methods it calls, so a recursive call on
 * the same scope overwrites them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class StripeAssemblyScope
        {
            /// <summary>
            /// The face array given to the most recent gpc call; it is assigned before the null
            /// check, so a rejected call still leaves the input here, and a recursive call replaces
            /// it with the new array.
            /// </summary>
            public Face[] faces;
            /// <summary>
            /// Identity set over faces, used to decide which side of an edge belongs to the faces
            /// being sewn; an edge side whose face is not in this set is treated as foreign.
            /// </summary>
            public HashSet<Face> faceSet;
            /// <summary>
            /// Rebuilt on every gpc entry from all rail lists stored in
            /// curvedJunctionRailsBySupport; a support whose list is null contributes nothing
            /// instead of throwing inside SelectMany.
            /// </summary>
            public HashSet<Edge> watchedJunctionRails;
            /// <summary>
            /// Owner face and boundary edge pairs from gsy that the later phases treat as still to
            /// be sewn; the integer indices passed to gth, gtk, gtl, gtm, gtn, gto, gtp and gtr
            /// refer to positions in this list, so it is only reassigned between phases, never
            /// while such indices are held.
            /// </summary>
            public List<Tuple<Face, Edge>> open;
            /// <summary>
            /// Endpoint distance under which two boundary ends count as coincident; chosen once per
            /// gpc call after the pole pass and reused for pairing, planar grouping, patch building
            /// and face validation.
            /// </summary>
            public double pairTolerance;
            /// <summary>
            /// Per-curve point cache keyed by curve object identity, so two distinct curves with
            /// equal geometry never share entries; created fresh on each gpc call and cleared
            /// before the split phase.
            /// </summary>
            public Dictionary<ICurve, Dictionary<double, GeoPoint>> preflightPoints;
            /// <summary>
            /// Reverse of preflightPoints, mapping a point back to a parameter per curve; it shares
            /// the same identity keying, creation and clearing rules.
            /// </summary>
            public Dictionary<ICurve, Dictionary<GeoPoint, double>> preflightParameters;
            /// <summary>
            /// Per-curve bounding cubes keyed by curve identity; cleared after every boundary
            /// split, because splitting replaces the curves these bounds were computed for.
            /// </summary>
            public Dictionary<ICurve, BoundingCube> boundarySearchBounds;

            /// <summary>
            /// Returns the sewn shell, or null on any failed phase: empty input, a gsy failure, a
            /// failed split, an unpaired boundary, a failed edge replacement, leftover open edges
            /// or an invalid face. It may call itself with a replaced face array after a junction
            /// fan or a face split.
            /// </summary>
            internal Shell gpc(Face[] faces)
            {
                this.faces = faces;
                if (faces == null || faces.Length == 0) return null;
                faceSet = new HashSet<Face>(faces);
                // Flattens every support's rail list into one identity set; SelectMany with the
                // null guard means a missing list adds nothing rather than failing.
                watchedJunctionRails = new HashSet<Edge>(curvedJunctionRailsBySupport.Values.SelectMany(supportRails => supportRails ?? Enumerable.Empty<Edge>()));

                // gsx is called with a stage label here and again after every pole merge below;
                // the sewing does not read any result from it.
                gsx("known closed-face pre-normalize");
                // An edge shared by two faces appears in both faces' AllEdges, so this set's Add
                // returning false makes each edge go through the pole pass only once.
                var preSewnBoundaries = new HashSet<Edge>();

                foreach (Face face in faces)
                    foreach (Edge candidate in face.AllEdges)
                        if (candidate != null && preSewnBoundaries.Add(candidate))
                        {
                            // Both flags require the face to be non-null and inside faceSet; an
                            // edge whose two sides are both known, or both foreign, is left
                            // untouched by the detachment below.
                            bool primaryKnown = candidate.PrimaryFace != null && faceSet.Contains(candidate.PrimaryFace);
                            bool secondaryKnown = candidate.SecondaryFace != null && faceSet.Contains(candidate.SecondaryFace);
                            // Drops the foreign side so an edge touching one known face becomes a
                            // one-sided boundary. Example: primary in the set and secondary
                            // outside removes the secondary; primary outside or null with a known
                            // secondary removes the primary.
                            if (primaryKnown && candidate.SecondaryFace != null && !secondaryKnown)
                                candidate.RemoveSecondaryFace();
                            else if (!primaryKnown && secondaryKnown)
                                candidate.RemovePrimaryFace();

                            // Vertex-coincidence tolerance for pole detection, capped at
                            // endpointTolerance. Example: with radius 1000 the radius term is
                            // 1e-5, the result is the larger of that and eps*1e3, and then at most
                            // endpointTolerance.
                            double curveTolerance = Math.Min(endpointTolerance, Math.Max(Precision.eps * 1e3, Math.Abs(radius) * 1e-8));
                            // Tolerance for the curve-collapse probes below; for a toroidal or
                            // rolling-ball corner primary surface it is raised to at least
                            // |radius|*1e-6, which is 1e-3 for radius 1000.
                            double preSewTolerance = Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-8);
                            if ((candidate.PrimaryFace?.Surface is RalveLin.GeoObject.ToroidalSurface) ||
                                (candidate.PrimaryFace?.Surface is RollingBallCornerSurface))
                                preSewTolerance = Math.Max(
                                    preSewTolerance,
                                    Math.Abs(radius) * 1e-6);
                            // A null curve, or one whose runtime type name is exactly FixedCurve,
                            // counts as degenerate without sampling; any other curve starts as not
                            // degenerate and must pass the probe test.
                            bool sameEndpoints = candidate.Curve3D == null ||
                                candidate.Curve3D.GetType().Name == "FixedCurve";
                            // Probing runs only when both end vertices are within curveTolerance
                            // of each other, a primary 2D curve exists, and the primary surface is
                            // one of the six listed surface types; everything else keeps
                            // sameEndpoints false.
                            if (!sameEndpoints &&
                                candidate.Curve3D != null &&
                                candidate.Vertex1 != null &&
                                candidate.Vertex2 != null &&
                                (candidate.Vertex1.Position | candidate.Vertex2.Position) <= curveTolerance &&
                                candidate.PrimaryCurve2D != null &&
                                ((candidate.PrimaryFace?.Surface is RuledSurface) ||
                                 (candidate.PrimaryFace?.Surface is CoonsBoundarySurface) ||
                                 (candidate.PrimaryFace?.Surface is TriangularBoundarySurface) ||
                                 (candidate.PrimaryFace?.Surface is RalveLin.GeoObject.ToroidalSurface) ||
                                 (candidate.PrimaryFace?.Surface is RollingBallFilletSurface) ||
                                 (candidate.PrimaryFace?.Surface is RollingBallCornerSurface)))
                            {
                                try
                                {
                                    // The curve counts as collapsed only if its start lies near
                                    // Vertex1 and the points at 0.25, 0.5, 0.75 and 1.0 all lie
                                    // within preSewTolerance of that start. A closed but
                                    // non-degenerate loop, such as a full circle, fails at the 0.5
                                    // probe and is therefore never merged as a pole.
                                    GeoPoint start = candidate.Curve3D.PointAt(0.0);
                                    double[] probes = { 0.25, 0.5, 0.75, 1.0 };
                                    sameEndpoints = (start | candidate.Vertex1.Position) <= preSewTolerance;
                                    for (int probeIndex = 0; sameEndpoints && probeIndex < probes.Length; ++probeIndex)
                                        sameEndpoints = (start | candidate.Curve3D.PointAt(probes[probeIndex])) <= preSewTolerance;
                                }
                                catch
                                {
                                    // Any exception while evaluating the curve counts as not
                                    // degenerate, so the edge keeps both vertices and its curve.
                                    sameEndpoints = false;
                                }
                            }
                            // Merges the two end vertices of a collapsed edge. The ReferenceEquals
                            // test skips edges whose ends are already one vertex, so a vertex is
                            // never merged with itself.
                            if (sameEndpoints &&
                                candidate.Vertex1 != null &&
                                candidate.Vertex2 != null &&
                                !ReferenceEquals(candidate.Vertex1, candidate.Vertex2) &&
                                (candidate.Vertex1.Position | candidate.Vertex2.Position) <= curveTolerance)
                            {
                                // Lists the edges incident to each end before the merge, so a
                                // trace shows which topology the merge joined.
                                trace?.Invoke(
                                    "known closed-face pole merge edge=" + candidate.GetHashCode() +
                                    " p0=" + candidate.Vertex1.Position +
                                    " p1=" + candidate.Vertex2.Position +
                                    " v1Incident=" + string.Join(",", candidate.Vertex1.Edges.Select(incident => incident.GetHashCode().ToString()).ToArray()) +
                                    " v2Incident=" + string.Join(",", candidate.Vertex2.Edges.Select(incident => incident.GetHashCode().ToString()).ToArray()));
                                // The two blocks below act on this edge in the same pass only if,
                                // after this merge, Vertex1 and Vertex2 refer to one vertex
                                // object.
                                candidate.Vertex1.MergeWith(candidate.Vertex2);
                                gsx("known closed-face post-pole-merge");
                            }
                            // A collapsed edge with one known face and a single shared vertex is
                            // sewn to its own face, so it no longer has a null SecondaryFace and
                            // is not left as an unpaired boundary.
                            if (candidate.SecondaryFace == null &&
                                candidate.PrimaryFace != null &&
                                faceSet.Contains(candidate.PrimaryFace) &&
                                candidate.Vertex1 != null &&
                                ReferenceEquals(candidate.Vertex1, candidate.Vertex2) &&
                                sameEndpoints &&
                                candidate.PrimaryCurve2D != null)
                            {
                                // The primary 2D curve is cloned before reversing, so the primary
                                // side keeps its original direction while the secondary side
                                // receives the opposite copy.
                                ICurve2D reversedCurve = candidate.PrimaryCurve2D.Clone();
                                reversedCurve.Reverse();
                                // The secondary side is marked with the opposite orientation to
                                // the primary, which matches the reversed 2D copy traversing the
                                // same pole in reverse.
                                candidate.SetSecondary(candidate.PrimaryFace, reversedCurve, !candidate.Forward(candidate.PrimaryFace));
                                trace?.Invoke("known closed-face sew self-closed pole face=" + candidate.PrimaryFace.Surface.GetType().Name);
                            }
                            // Applies to every two-sided collapsed edge, including one sewn just
                            // above.
                            if (sameEndpoints &&
                                candidate.Vertex1 != null &&
                                ReferenceEquals(candidate.Vertex1, candidate.Vertex2) &&
                                candidate.PrimaryFace != null &&
                                candidate.SecondaryFace != null)
                            {
                                // Dropping the 3D curve means the edge is treated as degenerate
                                // later on: sameEndpoints is true for a null curve, and the split
                                // phase skips edges without a curve.
                                candidate.Curve3D = null;
                                // On a ruled surface, a primary 2D curve with constant u (start
                                // and end x differing by less than 1e-12) marks a pole at that u.
                                // Example: a 2D curve from (0.3, 0) to (0.3, 1) declares a pole at
                                // 0.3.
                                if (candidate.PrimaryFace.Surface is RuledSurface rulePole &&
                                    candidate.PrimaryCurve2D != null &&
                                    Math.Abs(candidate.PrimaryCurve2D.StartPoint.x - candidate.PrimaryCurve2D.EndPoint.x) < 1e-12)
                                    rulePole.DeclareTopologicalPole(candidate.PrimaryCurve2D.StartPoint.x);
                                trace?.Invoke("known closed-face sew canonicalized pole face=" + candidate.PrimaryFace.Surface.GetType().Name);
                            }
                        }

                // First boundary list after the pole pass; a null result from gsy ends the whole
                // sewing.
                open = gsy();
                if (open == null) return null;
                // The delegate is copied into a local before the null test, so the delegate that
                // was tested is the one that gets invoked; the same pattern recurs below.
                Action<string> traceAfterSticher = trace;
                if (traceAfterSticher != null) traceAfterSticher("known closed-face preflight begin open=" + open.Count);

                // True when at least one face is an offset surface whose base is a NURBS surface
                // or a rolling-ball fillet; this switches several tolerances below to the tight
                // radius-based value.
                bool isKnownClosedFaceCandidate = faces.Any(face =>
                    face?.Surface is OffsetSurface offsetCandidate &&
                    (offsetCandidate.BaseSurface is RalveLin.GeoObject.NurbsSurface ||
                     offsetCandidate.BaseSurface is RollingBallFilletSurface));
                // The tight value max(eps*100, |radius|*1e-8) applies under distributed junction
                // patches or a known closed-face candidate; otherwise four times
                // endpointTolerance, for example 4e-6 when endpointTolerance is 1e-6.
                pairTolerance = allowDistributedJunctionPatches || isKnownClosedFaceCandidate ?
                    Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-8) :
                    endpointTolerance * 4.0;
                // Identity comparers keep cache entries per curve object, not per curve value.
                preflightPoints = new Dictionary<ICurve, Dictionary<double, GeoPoint>>(ReferenceEqualityComparer.Instance);
                preflightParameters = new Dictionary<ICurve, Dictionary<GeoPoint, double>>(ReferenceEqualityComparer.Instance);
                boundarySearchBounds = new Dictionary<ICurve, BoundingCube>(ReferenceEqualityComparer.Instance);

                // After the loop, changed stays true only if every open boundary found some other
                // boundary for which gtc returned true; the loop stops at the first boundary with
                // no such partner. With an empty open list the loop never runs, so changed stays
                // true.
                bool changed = true;
                // This if has no braces and governs only the for loop; under distributed junction
                // patches the gtc scan is skipped entirely.
                if (!allowDistributedJunctionPatches)
                for (int candidateIndex = 0; candidateIndex < open.Count && changed; ++candidateIndex)
                {
                    // Reset for each boundary; the break below sets it again as soon as one
                    // partner is found, so at most one gtc hit is needed per boundary.
                    changed = false;
                    for (int otherIndex = 0; otherIndex < open.Count; ++otherIndex)
                    {
                        if (otherIndex == candidateIndex)
                            continue;
                        if (gtc(open[candidateIndex].Item2, open[otherIndex].Item2))
                        {
                            changed = true;
                            break;
                        }
                    }
                }
                // Looks for pairs of edges within one face for which gtf returns true. The break
                // leaves only the inner loop, so each outer edge records at most one partner, but
                // every face and every outer edge is still scanned.
                bool splitChanged = false;
                HashSet<Edge> interferingBoundaries = new HashSet<Edge>();
                for (int surfaceIndex = 0; surfaceIndex < faces.Length; ++surfaceIndex)
                {
                    Face interfereFace = faces[surfaceIndex];
                    Edge[] interfereEdges = interfereFace.AllEdges;
                    for (int outerIndex = 0; outerIndex < interfereEdges.Length; ++outerIndex)
                        for (int innerIndex = 0; innerIndex < interfereEdges.Length; ++innerIndex)
                            if (outerIndex != innerIndex &&
                                gtf(interfereEdges[outerIndex], interfereEdges[innerIndex], true))
                            {
                                // Any hit forces the split phase to run and makes every later face
                                // go through the gpd cleanup after the splits.
                                splitChanged = true;
                                interferingBoundaries.Add(interfereEdges[outerIndex]);
                                interferingBoundaries.Add(interfereEdges[innerIndex]);
                                trace?.Invoke("known closed-face nested boundary interference face=" +
                                    interfereFace.Surface.GetType().Name);
                                break;
                            }
                }
                // Clears cached points and parameters before the split phase, so no value stored
                // for a curve before splitting is read afterward.
                preflightPoints.Clear();
                preflightParameters.Clear();
                // The split phase is skipped only without distributed junction patches, when every
                // boundary had a gtc partner and no same-face interference was found.
                if (!allowDistributedJunctionPatches && changed && !splitChanged)
                {
                    trace?.Invoke("known closed-face exact split skipped; all full boundaries already have exact counterparts count=" + open.Count);
                }
                else
                {
                    // Splitting adds sub-edges to faces but does not change open, so the loop goes
                    // over the list captured before splitting; open is rebuilt after this phase.
                    for (int splitIndex = 0; splitIndex < open.Count; ++splitIndex)
                    {
                        Face owner = open[splitIndex].Item1;
                        Edge boundary = open[splitIndex].Item2;
                        // Entries without an owner face cannot receive split vertices and are
                        // skipped; boundaries without a 3D curve fall through the test below
                        // unchanged.
                        if (owner == null)
                            continue;
                        if (boundary?.Curve3D != null)
                        {
                            // True if the owner holds this very edge, or an edge whose curve lies
                            // on the boundary curve within the larger of pairTolerance and
                            // 8*endpointTolerance.
                            bool ownerContainsStripeBoundary = owner.AllEdges
                                .Any(edge => ReferenceEquals(edge, boundary) ||
                                    (edge?.Curve3D != null && edge.Curve3D.IsOnCurve3D(boundary.Curve3D, Math.Max(pairTolerance, endpointTolerance * 8.0))));
                            // A protected stripe-support boundary is split only if its owner also
                            // holds it or a curve lying on it.
                            if (exactStripeSupportBoundariesProtectedFromPaving.Contains(boundary) &&
                                !ownerContainsStripeBoundary)
                                continue;
                            // Under distributed junction patches, boundaries carrying a
                            // SurfaceCurve are never split.
                            if (allowDistributedJunctionPatches &&
                                boundary.Curve3D is RalveLin.GeoObject.SurfaceCurve)
                                continue;
                            // Under distributed junction patches, an owner that has other open
                            // boundaries and does not hold this boundary's curve is skipped for
                            // this boundary.
                            if (allowDistributedJunctionPatches &&
                                !ownerContainsStripeBoundary &&
                                open.Any(item => ReferenceEquals(item.Item1, owner) && !ReferenceEquals(item.Item2, boundary)))
                                continue;
                            double boundaryLength;
                            // A curve whose length cannot be computed is left unsplit instead of
                            // aborting the sewing.
                            try { boundaryLength = boundary.Curve3D.Length; }
                            catch { continue; }
                            // The same radius-based tight tolerance as pairTolerance's tight
                            // branch, recomputed here so it applies even when pairTolerance is the
                            // looser 4*endpointTolerance.
                            double nestedSplitTolerance = Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-8);
                            // True when another interfering edge from the same-face scan lies on
                            // this boundary; the split then uses only such edges and the tight
                            // tolerance.
                            bool splitAgainstInterferingBoundary = interferingBoundaries.Any(nested =>
                                nested != null && !ReferenceEquals(nested, boundary) &&
                                nested.Curve3D != null && nested.Curve3D.IsOnCurve3D(boundary.Curve3D, Math.Max(nestedSplitTolerance, Precision.eps * 10.0)));
                            // Distance tolerance for accepting a split point; it is tight for
                            // interference or known closed-face input, and pairTolerance
                            // otherwise.
                            double splitCurveTolerance = splitAgainstInterferingBoundary || isKnownClosedFaceCandidate ?
                                nestedSplitTolerance : pairTolerance;
                            // Converts a distance tolerance into a fraction of the normalized
                            // parameter, capped at 0.05. Example: tolerance 1e-6 on a curve of
                            // length 10 gives 1e-7; on a curve shorter than the tolerance the
                            // denominator becomes the tolerance itself, the fraction would be 1,
                            // and the cap makes it 0.05.
                            double minimumEndpointCutDistance = Math.Min(0.05, (splitAgainstInterferingBoundary || isKnownClosedFaceCandidate ? splitCurveTolerance : endpointTolerance) /
                                Math.Max(boundaryLength, splitAgainstInterferingBoundary || isKnownClosedFaceCandidate ?
                                    splitCurveTolerance : endpointTolerance));
                            // Keys are normalized curve parameters kept in ascending order, which
                            // is the order boundary.Split receives the cut vertices in.
                            SortedList<double, Vertex> sortedSplitPoints = new SortedList<double, Vertex>();
                            // Split sources are the endpoints of other open boundaries, of the
                            // owner's edges and of the interfering edges, minus the boundary
                            // itself and any edge without a 3D curve; Distinct removes edges
                            // reached by more than one route.
                            List<Edge> splitCandidates = open
                                .Select(item => item.Item2)
                                .Concat(owner.AllEdges)
                                .Concat(interferingBoundaries)
                                .Where(edge => edge?.Curve3D != null && !ReferenceEquals(edge, boundary))
                                .Distinct()
                                .ToList();
                            for (int splitCandidateIndex = 0; splitCandidateIndex < splitCandidates.Count; ++splitCandidateIndex)
                            {
                                Edge candidate = splitCandidates[splitCandidateIndex];
                                if (candidate?.Curve3D == null)
                                    continue;
                                // For an interference split, a candidate counts only if it is
                                // itself interfering and lies on the boundary within the tight
                                // tolerance.
                                if (splitAgainstInterferingBoundary &&
                                    (!interferingBoundaries.Contains(candidate) ||
                                    !candidate.Curve3D.IsOnCurve3D(boundary.Curve3D, Math.Max(nestedSplitTolerance, Precision.eps * 10.0))))
                                    continue;
                                // Without interference, and when allowMixedOpenSmoothChain is set,
                                // a candidate must also pass gtd against the boundary curve with
                                // its flag false.
                                if (!splitAgainstInterferingBoundary &&
                                    allowMixedOpenSmoothChain &&
                                    !gtd(boundary.Curve3D, candidate.Curve3D, false))
                                    continue;
                                Vertex[] endpoints = { candidate.Vertex1, candidate.Vertex2 };
                                for (int endpointIndex = 0; endpointIndex < endpoints.Length; ++endpointIndex)
                                {
                                    Vertex endpoint = endpoints[endpointIndex];
                                    // Endpoints that coincide with the boundary's vertices or
                                    // curve ends are skipped, so no cut produces a zero-length
                                    // piece at either end.
                                    if (endpoint == null ||
                                        (endpoint.Position | boundary.Vertex1.Position) <= splitCurveTolerance ||
                                        (endpoint.Position | boundary.Vertex2.Position) <= splitCurveTolerance ||
                                        (endpoint.Position | boundary.Curve3D.StartPoint) <= splitCurveTolerance ||
                                        (endpoint.Position | boundary.Curve3D.EndPoint) <= splitCurveTolerance)
                                        continue;
                                    double param;
                                    GeoPoint projected;
                                    // gte supplies the parameter on the boundary curve and the
                                    // projected point; a false result skips the endpoint.
                                    bool hasProjection = gte(boundary.Curve3D, endpoint.Position, out param, out projected);
                                    // A cut is accepted only strictly between
                                    // minimumEndpointCutDistance and 1 minus it, and only if the
                                    // projection lies within splitCurveTolerance of the endpoint.
                                    // Example: with a fraction of 0.01, parameter 0.005 is
                                    // rejected and 0.5 is kept if its projection is close enough.
                                    if (!hasProjection ||
                                        param < -minimumEndpointCutDistance ||
                                        param > 1.0 + minimumEndpointCutDistance ||
                                        (projected | endpoint.Position) > splitCurveTolerance ||
                                        param <= minimumEndpointCutDistance ||
                                        param >= 1.0 - minimumEndpointCutDistance)
                                        continue;
                                    // Near-duplicate parameters within minimumEndpointCutDistance
                                    // are dropped, so the vertex found first wins. This also keeps
                                    // SortedList.Add from receiving an equal key, which would
                                    // throw.
                                    bool replacedSamePoint = false;
                                    foreach (double key in sortedSplitPoints.Keys)
                                        if (Math.Abs(key - param) <= minimumEndpointCutDistance)
                                        {
                                            replacedSamePoint = true;
                                            break;
                                        }
                                    // Example: with the fraction 0.01 and a key at 0.40, a later
                                    // parameter of 0.405 is ignored and 0.42 is added.
                                    if (!replacedSamePoint)
                                        sortedSplitPoints.Add(param, endpoints[endpointIndex]);
                                }
                            }

                            // No cut point survived, so this boundary is left as it is.
                            if (sortedSplitPoints.Count == 0)
                                continue;
                            Action<string> traceSplit = trace;
                            if (traceSplit != null) traceSplit("known closed-face exact split planned faceIndex=" + Array.IndexOf(faces, owner) + " face=" + owner.Surface.GetType().Name + " edge=" + boundary.GetHashCode() + " curve=" + boundary.Curve3D.GetType().Name + " source=" + boundary.Vertex1.Position + "->" + boundary.Vertex2.Position);
                            foreach (KeyValuePair<double, Vertex> splitPoint in sortedSplitPoints)
                            {
                                Action<string> traceSplitPoint = trace;
                                if (traceSplitPoint != null) traceSplitPoint("known closed-face exact split point parameter=" + splitPoint.Key.ToString("G17") + " vertex=" + splitPoint.Value.Position);
                                // Each cut vertex is given its uv position on the owner surface
                                // before the split, so the sub-edges created by Split can find it
                                // on that face.
                                splitPoint.Value.AddPositionOnFace(owner, owner.Surface.PositionOf(splitPoint.Value.Position));
                            }

                            // The split tolerance follows this precedence: splitCurveTolerance for
                            // interference or known closed input, then pairTolerance under
                            // distributed patches, otherwise endpointTolerance.
                            Edge[] boundaryParts = boundary.Split(sortedSplitPoints, splitAgainstInterferingBoundary || isKnownClosedFaceCandidate ? splitCurveTolerance : allowDistributedJunctionPatches ? pairTolerance : endpointTolerance);
                            // Cached bounds refer to curves that the split has just replaced, so
                            // they are dropped after every split.
                            boundarySearchBounds.Clear();
                            // n cut points must yield exactly n+1 pieces, for example 2 points
                            // give 3 edges; any other count, or null, aborts the whole sewing.
                            if (boundaryParts == null || boundaryParts.Length != sortedSplitPoints.Count + 1)
                            {
                                trace?.Invoke("known closed-face exact sub-edge split failed");
                                return null;
                            }
                            Action<string> traceSplitResult = trace;
                            if (traceSplitResult != null)
                                traceSplitResult("known closed-face exact sub-edge split count=" + boundaryParts.Length +
                                    " face=" + owner.Surface.GetType().Name + " curve=" + boundary.Curve3D.GetType().Name);
                            string loopSplitDiagnostic;
                            // Strict loop validation after each split is only traced here; an
                            // invalid face is handled later in the final validation pass.
                            if (!RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(owner, endpointTolerance, out loopSplitDiagnostic))
                                trace?.Invoke("known closed-face exact sub-edge split invalid face: " + loopSplitDiagnostic);
                        }
                    }

                    // Only after interference splits, gpd is called on each face's outline and
                    // then on its holes. Every true result restarts from the outline, so the
                    // do/while ends only after one full round in which gpd returned false for
                    // every loop.
                    if (splitChanged)
                    {
                        double cancellationTolerance = Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-8);
                        foreach (Face cancellationFace in faces)
                        {
                            bool cancelled;
                            do
                            {
                                cancelled = gpd(cancellationFace, cancellationFace.GetOutlineEdgesReference(), cancellationTolerance);
                                if (!cancelled)
                                {
                                    for (int holeIndex = 0; holeIndex < cancellationFace.HoleCount; ++holeIndex)
                                        if (gpd(cancellationFace, cancellationFace.GetHoleEdgesReference(holeIndex), cancellationTolerance))
                                        {
                                            cancelled = true;
                                            break;
                                        }
                                }
                            }
                            while (cancelled);
                        }
                    }
                }

                // Rebuilt because splitting replaced boundary edges, so the indices used from here
                // on refer to the new list.
                open = gsy();
                if (open == null) return null;
                // Collects, per plane face, its boundaries that are still one-sided with that face
                // as primary and for which gth is false; the loop condition skips all of this
                // under distributed junction patches.
                Dictionary<Face, List<Edge>> planarBoundaryGroups = new Dictionary<Face, List<Edge>>();
                for (int boundaryIndex = 0; !allowDistributedJunctionPatches && boundaryIndex < open.Count; ++boundaryIndex)
                {
                    Face planarFace = open[boundaryIndex].Item1;
                    Edge boundary = open[boundaryIndex].Item2;
                    if (!(planarFace?.Surface is PlaneSurface) ||
                        boundary == null ||
                        !ReferenceEquals(boundary.PrimaryFace, planarFace) ||
                        boundary.SecondaryFace != null ||
                        gth(boundaryIndex))
                        continue;
                    List<Edge> boundaries;
                    if (!planarBoundaryGroups.TryGetValue(planarFace, out boundaries))
                    {
                        boundaries = new List<Edge>();
                        planarBoundaryGroups.Add(planarFace, boundaries);
                    }
                    boundaries.Add(boundary);
                }
                int planarLoopFixes = 0;
                foreach (KeyValuePair<Face, List<Edge>> planarGroup in planarBoundaryGroups)
                {
                    // Groups a plane face's boundaries into connected parts. Two parts join when
                    // they share an endpoint, within pairTolerance as judged by
                    // SameLoopVertexForIxviTo. Each part is then passed to gtj for repair.
                    List<Edge> unmatched = new List<Edge>(planarGroup.Value);
                    // Scanning from the end lets RemoveAt run without skipping entries, and the
                    // do/while repeats until a pass adds nothing. Example: if C touches only B and
                    // is scanned before B joins, the next pass picks C up.
                    while (unmatched.Count > 0)
                    {
                        List<Edge> component = new List<Edge> { unmatched[0] };
                        unmatched.RemoveAt(0);
                        bool grew;
                        do
                        {
                            grew = false;
                            for (int candidateIndex = unmatched.Count - 1; candidateIndex >= 0; --candidateIndex)
                            {
                                Edge candidate = unmatched[candidateIndex];
                                bool sharesVertex = false;
                                for (int componentEdgeIndex = 0; componentEdgeIndex < component.Count && !sharesVertex; ++componentEdgeIndex)
                                {
                                    Edge other = component[componentEdgeIndex];
                                    sharesVertex = SameLoopVertexForIxviTo(candidate.Vertex1, other.Vertex1, pairTolerance) ||
                                        SameLoopVertexForIxviTo(candidate.Vertex1, other.Vertex2, pairTolerance) ||
                                        SameLoopVertexForIxviTo(candidate.Vertex2, other.Vertex1, pairTolerance) ||
                                        SameLoopVertexForIxviTo(candidate.Vertex2, other.Vertex2, pairTolerance);
                                }
                                if (!sharesVertex)
                                    continue;
                                component.Add(candidate);
                                unmatched.RemoveAt(candidateIndex);
                                grew = true;
                            }
                        }
                        while (grew);
                        // coe is given the face and the component's edges, and its result is only
                        // written to the trace.
                        trace?.Invoke("known closed-face unmatched planar component ownerFaceIndex=" + Array.IndexOf(faces, planarGroup.Key) + " edges=" + component.Count + " outlineEdges=" + (planarGroup.Key.OutlineEdges?.Length ?? 0) + " holes=" + planarGroup.Key.HoleCount + " storedLoopSubset=" + coe(planarGroup.Key, component.ToArray()));
                        // gtj receives one component and the face's whole group; each true result
                        // is counted, and any count above zero triggers a new gsy call.
                        if (gtj(planarGroup.Key, component.ToArray(), planarGroup.Value))
                            planarLoopFixes++;
                    }
                }
                // The boundary list is refreshed only when at least one planar component was
                // changed, since otherwise the earlier list still applies.
                if (planarLoopFixes > 0)
                {
                    open = gsy();
                    if (open == null)
                        return null;
                    trace?.Invoke("known closed-face planar point-lobes normalized=" + planarLoopFixes + " openAfter=" + open.Count);
                }
                // Lists every remaining boundary with its owner index and endpoints; this runs
                // only when a trace delegate is set.
                if (trace != null)
                    for (int componentExamineIndex = 0; componentExamineIndex < open.Count; ++componentExamineIndex)
                    {
                        var examinedEntry = open[componentExamineIndex];
                        Face diagnosticFace = examinedEntry.Item1;
                        Edge diagnosticEdge = examinedEntry.Item2;
                        trace("known closed-face open candidate index=" + componentExamineIndex +
                            " faceIndex=" + Array.IndexOf(faces, diagnosticFace) +
                            " face=" + (diagnosticFace?.Surface?.GetType().Name ?? "null") +
                            " curve=" + (diagnosticEdge?.Curve3D?.GetType().Name ?? "null") +
                            " v1=" + diagnosticEdge?.Vertex1?.Position +
                            " v2=" + diagnosticEdge?.Vertex2?.Position);
                    }
                // The fan replacement runs at most once per sewing chain: the flag is set just
                // before the recursive gpc call, so the restarted call skips this block.
                if (!practicalJunctionPatchAttempted && !allowDistributedJunctionPatches)
                {
                    // Indices for which gtk returns false form the unmatched set that is grouped
                    // into components.
                    List<int> unmatchedIndices = new List<int>();
                    for (int boundaryIndex = 0; boundaryIndex < open.Count; ++boundaryIndex)
                        if (!gtk(boundaryIndex))
                            unmatchedIndices.Add(boundaryIndex);
                    // Breadth-first grouping of unmatched indices, with gtl deciding adjacency;
                    // every index is removed from remaining when it is queued, so each one ends up
                    // in exactly one component.
                    List<List<int>> components = new List<List<int>>();
                    HashSet<int> remaining = new HashSet<int>(unmatchedIndices);
                    while (remaining.Count > 0)
                    {
                        int seedIndex = remaining.First();
                        remaining.Remove(seedIndex);
                        Queue<int> queue = new Queue<int>();
                        queue.Enqueue(seedIndex);
                        List<int> component = new List<int>();
                        while (queue.Count > 0)
                        {
                            int currentIndex = queue.Dequeue();
                            component.Add(currentIndex);
                            // Adjacency is tested only against indices still in remaining, so
                            // indices already placed are never queued again.
                            List<int> adjacent = remaining.Where(otherIndex => gtl(currentIndex, otherIndex)).ToList();
                            for (int adjacentIndex = 0; adjacentIndex < adjacent.Count; ++adjacentIndex)
                            {
                                int otherIndex = adjacent[adjacentIndex];
                                remaining.Remove(otherIndex);
                                queue.Enqueue(otherIndex);
                            }
                        }
                        components.Add(component);
                    }
                    // Picks the first component that has exactly four boundaries, all owned by one
                    // toroidal face listed in junctionFaces, and for which gtm returns true.
                    List<int> boundaryComponent = null;
                    Face provisionalJunction = null;
                    for (int componentIndex = 0; componentIndex < components.Count; ++componentIndex)
                    {
                        List<int> ownerComponent = components[componentIndex];
                        Face unmatchedComponentOwner = ownerComponent.Count > 0 ? open[ownerComponent[0]].Item1 : null;
                        // This gtm call only feeds the trace; its outputs are discarded.
                        bool componentLooksClosedForPatch = gtm(ownerComponent, out var _, out var _);
                        trace?.Invoke("known closed-face unmatched component index=" + componentIndex + " edges=" + ownerComponent.Count + " owners=" + ownerComponent.Select(gtn).Distinct().Count() + " surface=" + (unmatchedComponentOwner?.Surface?.GetType().Name ?? "null") + " junction=" + (unmatchedComponentOwner != null && junctionFaces.Contains(unmatchedComponentOwner)) + " closed=" + componentLooksClosedForPatch);
                        if (ownerComponent.Count != 4)
                            continue;
                        if (!(unmatchedComponentOwner?.Surface is RalveLin.GeoObject.ToroidalSurface) ||
                            !junctionFaces.Contains(unmatchedComponentOwner) ||
                            !ownerComponent.All(boundaryIndex => ReferenceEquals(open[boundaryIndex].Item1, unmatchedComponentOwner)) ||
                            !gtm(ownerComponent, out var _, out var _))
                            continue;
                        boundaryComponent = ownerComponent;
                        provisionalJunction = unmatchedComponentOwner;
                        break;
                    }
                    // Fallback when no unmatched component qualifies: all boundaries, matched or
                    // not, are grouped by owner, and a toroidal junction face owning exactly four
                    // of them that passes gtm becomes the provisional junction.
                    if (provisionalJunction == null)
                    {
                        var candidateOwners = open
                            .Select((entry, index) => new
                            {
                                face = entry.Item1,
                                index = index
                            })
                            .Where(item => item.face != null)
                            .GroupBy(item => item.face, item => item.index);
                        foreach (IGrouping<Face, int> ownerGroup in candidateOwners)
                        {
                            List<int> ownerIndices = ownerGroup.ToList();
                            Face ownerFace = ownerGroup.Key;
                            if (ownerIndices.Count != 4 ||
                                !(ownerFace?.Surface is RalveLin.GeoObject.ToroidalSurface) ||
                                !junctionFaces.Contains(ownerFace))
                                continue;
                            if (!gtm(ownerIndices, out var _, out var _))
                                continue;
                            boundaryComponent = ownerIndices;
                            provisionalJunction = ownerFace;
                            trace?.Invoke("known closed-face provisional junction located by complete face boundary faceIndex=" + Array.IndexOf(faces, ownerFace) + " edges=" + ownerIndices.Count);
                            break;
                        }
                    }
                    List<int> exactLoopComponent = null;
                    List<int> pairedExactLoopBoundaries = null;
                    List<bool> exactLoopReversed = null;
                    if (boundaryComponent != null)
                    {
                        // gto supplies the reference points for the junction boundaries; each one
                        // is later measured against its nearest point on a candidate loop.
                        List<GeoPoint> provisionalPoints = boundaryComponent.SelectMany(gto).ToList();
                        // How far the junction boundary may sit from a candidate loop. Example:
                        // radius 2 and pairTolerance 1e-6 give max(2e-5, 0.7) = 0.7.
                        double proximityTolerance = Math.Max(pairTolerance * 20.0, Math.Abs(radius) * 0.35);
                        double exactLoopBestDistance = double.MaxValue;
                        // Starts from the unmatched components and adds components grown by gtl
                        // over every boundary not owned by the junction and with gth false, so one
                        // index can appear in both sets.
                        List<List<int>> exactLoopComponents = new List<List<int>>(components);
                        HashSet<int> exactLoopRemaining = new HashSet<int>(Enumerable.Range(0, open.Count).Where(boundaryIndex => !ReferenceEquals(open[boundaryIndex].Item1, provisionalJunction) && !gth(boundaryIndex)));
                        while (exactLoopRemaining.Count > 0)
                        {
                            int exactLoopSeed = exactLoopRemaining.First();
                            exactLoopRemaining.Remove(exactLoopSeed);
                            Queue<int> exactLoopQueue = new Queue<int>();
                            exactLoopQueue.Enqueue(exactLoopSeed);
                            List<int> exactLoopContact = new List<int>();
                            while (exactLoopQueue.Count > 0)
                            {
                                int currentIndex = exactLoopQueue.Dequeue();
                                exactLoopContact.Add(currentIndex);
                                List<int> exactLoopAdjacent = exactLoopRemaining.Where(otherIndex => gtl(currentIndex, otherIndex)).ToList();
                                foreach (int exactLoopOtherIndex in exactLoopAdjacent)
                                {
                                    exactLoopRemaining.Remove(exactLoopOtherIndex);
                                    exactLoopQueue.Enqueue(exactLoopOtherIndex);
                                }
                            }
                            exactLoopComponents.Add(exactLoopContact);
                        }
                        // Only six-boundary components other than the junction's own group are
                        // considered as the loop around the junction.
                        for (int componentIndex = 0; componentIndex < exactLoopComponents.Count; ++componentIndex)
                        {
                            List<int> component = exactLoopComponents[componentIndex];
                            if (ReferenceEquals(component, boundaryComponent) || component.Count != 6)
                                continue;
                            // gtp maps each boundary to a face; a candidate needs at least four
                            // distinct faces, must not include the junction and must pass gtm,
                            // whose outputs give the traversal order and direction flags.
                            HashSet<Face> adjustedFaces = new HashSet<Face>(component.Select(gtp));
                            bool includesProvisionalJunction = adjustedFaces.Contains(provisionalJunction);
                            List<int> pairedBoundaries;
                            List<bool> reversed;
                            bool allBoundaryPointsPair = gtm(component, out pairedBoundaries, out reversed);
                            trace?.Invoke("known closed-face exact-loop candidate edges=" +
                                component.Count + " owners=" + adjustedFaces.Count +
                                " ownerIndices=" + string.Join(",", adjustedFaces.Select(face => Array.IndexOf(faces, face))) +
                                " containsProvisional=" + includesProvisionalJunction +
                                " closed=" + allBoundaryPointsPair);
                            if (adjustedFaces.Count < 4 || includesProvisionalJunction || !allBoundaryPointsPair)
                                continue;
                            // For each junction point this takes the distance to the nearest loop
                            // point from gtr and keeps the largest, so the whole junction must lie
                            // near the loop. Example: nearest distances 0.1, 0.3 and 0.2 give 0.3.
                            List<GeoPoint> exactLoopPoints = component.SelectMany(gtr).ToList();
                            double maximumProvisionalDistance = 0.0;
                            foreach (GeoPoint provisionalPoint in provisionalPoints)
                            {
                                double nearestExact = exactLoopPoints.Min(point => point | provisionalPoint);
                                maximumProvisionalDistance = Math.Max(maximumProvisionalDistance, nearestExact);
                            }
                            if (trace != null) trace("known closed-face exact-loop proximity max=" + maximumProvisionalDistance + " tolerance=" + proximityTolerance);
                            if (allBoundaryPointsPair)
                                for (int exactLoopReportIndex = 0; exactLoopReportIndex < pairedBoundaries.Count; ++exactLoopReportIndex)
                                {
                                    Face reportFace = open[pairedBoundaries[exactLoopReportIndex]].Item1;
                                    Edge reportEdge = open[pairedBoundaries[exactLoopReportIndex]].Item2;
                                    bool reportReversed = reversed[exactLoopReportIndex];
                                    // A reversed flag means the loop traverses this edge from
                                    // Vertex2 to Vertex1.
                                    GeoPoint reportStart = reportReversed ? reportEdge.Vertex2.Position : reportEdge.Vertex1.Position;
                                    GeoPoint reportEnd = reportReversed ? reportEdge.Vertex1.Position : reportEdge.Vertex2.Position;
                                    trace?.Invoke("known closed-face exact-loop edge[" + exactLoopReportIndex + "] owner=" + Array.IndexOf(faces, reportFace) +
                                        " surface=" + (reportFace?.Surface?.GetType().Name ?? "null") +
                                        " curve=" + (reportEdge?.Curve3D?.GetType().Name ?? "null") +
                                        " reverse=" + reportReversed + " start=" + reportStart + " end=" + reportEnd +
                                        " length=" + (reportEdge?.Curve3D?.Length ?? 0.0));
                                }
                            // Keeps the closest loop within proximityTolerance; the strict
                            // less-than means a later loop with an equal distance does not replace
                            // an earlier one.
                            if (maximumProvisionalDistance <= proximityTolerance &&
                                maximumProvisionalDistance < exactLoopBestDistance)
                            {
                                exactLoopBestDistance = maximumProvisionalDistance;
                                exactLoopComponent = component;
                                pairedExactLoopBoundaries = pairedBoundaries;
                                exactLoopReversed = reversed;
                            }
                        }
                    }
                    if (provisionalJunction != null && exactLoopComponent != null)
                    {
                        try
                        {
                            // For each loop edge in traversal order, its start is stored in
                            // exactPoints and its end in providentialPoints.
                            List<GeoPoint> exactPoints = new List<GeoPoint>();
                            List<GeoPoint> providentialPoints = new List<GeoPoint>();
                            for (int exactLoopIndex = 0; exactLoopIndex < pairedExactLoopBoundaries.Count; ++exactLoopIndex)
                            {
                                Edge patchBoundary = open[pairedExactLoopBoundaries[exactLoopIndex]].Item2;
                                bool reverseLoopEdge = exactLoopReversed[exactLoopIndex];
                                exactPoints.Add(reverseLoopEdge ? patchBoundary.Vertex2.Position : patchBoundary.Vertex1.Position);
                                providentialPoints.Add(reverseLoopEdge ? patchBoundary.Vertex1.Position : patchBoundary.Vertex2.Position);
                            }
                            // The fan centre is the plain average of the loop start points, for
                            // example (0,0,0), (2,0,0), (2,2,0), (0,2,0) give (1,1,0).
                            GeoPoint exactCenter = new GeoPoint(exactPoints.Average(point => point.x), exactPoints.Average(point => point.y), exactPoints.Average(point => point.z));
                            List<Face> practicalPatchFaces = new List<Face>();
                            for (int exactLoopIndex = 0; exactLoopIndex < pairedExactLoopBoundaries.Count; ++exactLoopIndex)
                            {
                                Face boundaryOwner = open[pairedExactLoopBoundaries[exactLoopIndex]].Item1;
                                Edge boundaryEdge = open[pairedExactLoopBoundaries[exactLoopIndex]].Item2;
                                GeoPoint exactOuter = exactPoints[exactLoopIndex];
                                GeoPoint providentialOuter = providentialPoints[exactLoopIndex];
                                // The curve is cloned and turned, if needed, to run from the loop
                                // start to the loop end. Example: if its StartPoint sits at
                                // providentialOuter, reverseError is near zero and the clone is
                                // reversed.
                                ICurve exactCurve = boundaryEdge.Curve3D.Clone();
                                double forwardError = Math.Max(exactCurve.StartPoint | exactOuter, exactCurve.EndPoint | providentialOuter);
                                double reverseError = Math.Max(exactCurve.StartPoint | providentialOuter, exactCurve.EndPoint | exactOuter);
                                if (reverseError < forwardError)
                                    exactCurve.Reverse();
                                // Any side whose curve ends miss the loop points by more than
                                // 2*pairTolerance, or whose start or end coincides with the
                                // centre, would make a bad triangle; clearing the list makes the
                                // count check fail, so the faces stay as they are.
                                if (Math.Min(forwardError, reverseError) > pairTolerance * 2.0 ||
                                    (exactOuter | exactCenter) <= pairTolerance ||
                                    (providentialOuter | exactCenter) <= pairTolerance)
                                {
                                    practicalPatchFaces.Clear();
                                    break;
                                }
                                // The two straight sides of each triangle run from the loop end
                                // and the loop start to the shared centre, so neighbouring
                                // triangles meet along common radial lines.
                                RalveLin.GeoObject.Line exactRadialB = RalveLin.GeoObject.Line.Construct();
                                exactRadialB.SetTwoPoints(providentialOuter, exactCenter);
                                RalveLin.GeoObject.Line exactRadialA = RalveLin.GeoObject.Line.Construct();
                                exactRadialA.SetTwoPoints(exactOuter, exactCenter);
                                // Each patch surface is bounded by the exact loop curve and the
                                // two radial lines, and is given the owner's surface as the extra
                                // argument.
                                TriangularBoundarySurface patchSurface = new TriangularBoundarySurface(
                                    exactCurve, exactRadialB, exactRadialA,
                                    boundaryOwner.Surface, null, null);
                                // The face covers the unit parameter triangle (0,0), (1,0), (0,1);
                                // a null result abandons the whole fan.
                                Face patchFace = Face.MakeFace(patchSurface, new SimpleShape(Border.MakePolygon(new[]
                                {
                                    new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0), new GeoPoint2D(0.0, 1.0)
                                })));
                                if (patchFace == null)
                                {
                                    practicalPatchFaces.Clear();
                                    break;
                                }
                                // Each patch takes the junction face's attributes, so it carries
                                // over whatever attributes the replaced face had.
                                patchFace.CopyAttributes(provisionalJunction);
                                practicalPatchFaces.Add(patchFace);
                            }
                            if (practicalPatchFaces.Count == pairedExactLoopBoundaries.Count)
                            {
                                practicalJunctionPatchAttempted = true;
                                // The junction face is removed, the patches are appended, and gpc
                                // starts over on the new array, overwriting every field of this
                                // scope.
                                List<Face> patchedFaces = faces.Where(face => !ReferenceEquals(face, provisionalJunction)).ToList();
                                patchedFaces.AddRange(practicalPatchFaces);
                                Action<string> tracePractical = trace;
                                if (tracePractical != null) tracePractical("known closed-face practical exact boundary fan replaces provisional torus sides=" + practicalPatchFaces.Count + " center=" + exactCenter);
                                return gpc(patchedFaces.ToArray());
                            }
                        }
                        catch (Exception exception)
                        {
                            // A failure while building the fan is traced and swallowed, so sewing
                            // continues by pairing the unchanged faces.
                            Action<string> tracePracticalException = trace;
                            if (tracePracticalException != null) tracePracticalException("known closed-face practical exact boundary fan exception=" + exception.GetType().Name + ": " + exception.Message);
                        }
                    }
                }
                // Greedy pairing. Each boundary that is still free takes a later free boundary
                // whose endpoints match within pairTolerance, in either direction, and whose whole
                // geometry TryMeasureEdgePairDeviation confirms. Matching endpoints alone do not count as a match.
                bool[] completedPairs = new bool[open.Count];
                // completedPairs marks indices already used on either side of a pair, and stitched
                // counts the pairs made; an index marked as the second member is skipped when the
                // outer loop reaches it.
                int stitched = 0;
                for (int candidateIndex = 0; candidateIndex < open.Count; ++candidateIndex)
                {
                    if (completedPairs[candidateIndex])
                        continue;
                    Edge candidate = open[candidateIndex].Item2;
                    List<int> matches = new List<int>();
                    for (int otherIndex = candidateIndex + 1; otherIndex < open.Count; ++otherIndex)
                    {
                        if (completedPairs[otherIndex])
                            continue;
                        Edge other = open[otherIndex].Item2;
                        // Distance for the same direction and for the opposite direction. Example:
                        // candidate (0,0,0)->(1,0,0) and other (1,0,0)->(0,0,0) give direct = 1
                        // and reverse = 0, so the pair passes the endpoint test in reverse.
                        double direct = Math.Max(candidate.Vertex1.Position | other.Vertex1.Position,
                            candidate.Vertex2.Position | other.Vertex2.Position);
                        double reverse = Math.Max(candidate.Vertex1.Position | other.Vertex2.Position,
                            candidate.Vertex2.Position | other.Vertex1.Position);
                        if (Math.Min(direct, reverse) > pairTolerance)
                            continue;
                        double endpointOnlyDeviation;
                        // Only gtg's result decides the match; the deviation it returns is used
                        // for the trace below.
                        bool certifiedFullGeometry = gtg(
                            candidate, other, out endpointOnlyDeviation);
                        if (certifiedFullGeometry)
                            matches.Add(otherIndex);
                        else
                            trace?.Invoke(
                                "known closed-face sew rejected endpoint-only candidate deviation=" +
                                endpointOnlyDeviation.ToString("G17") +
                                " first=" + candidateIndex + "/" + Array.IndexOf(faces, open[candidateIndex].Item1) +
                                ":" + (open[candidateIndex].Item1.Surface?.GetType().Name ?? "null") + "/" +
                                (candidate.Curve3D?.GetType().Name ?? "null") + ":" + candidate.Vertex1.Position + "->" + candidate.Vertex2.Position +
                                " second=" + otherIndex + "/" + Array.IndexOf(faces, open[otherIndex].Item1) +
                                ":" + (open[otherIndex].Item1.Surface?.GetType().Name ?? "null") + "/" +
                                (other.Curve3D?.GetType().Name ?? "null") + ":" + other.Vertex1.Position + "->" + other.Vertex2.Position +
                                " firstMid=" + candidate.Curve3D.PointAt(0.5) +
                                " secondMid=" + other.Curve3D.PointAt(0.5));
                    }
                    // A boundary with no confirmed partner ends the whole sewing; before that, the
                    // boundaries with any endpoint within pairTolerance are traced to show what
                    // was close.
                    if (matches.Count == 0)
                    {
                        int[] nearbyIndices = open
                            .Select((entry, index) => new { entry, index })
                            .Where(item => item.index != candidateIndex && item.entry.Item2 != null &&
                                item.entry.Item2.Vertex1 != null && item.entry.Item2.Vertex2 != null &&
                                new[] { candidate.Vertex1.Position | item.entry.Item2.Vertex1.Position,
                                    candidate.Vertex1.Position | item.entry.Item2.Vertex2.Position,
                                    candidate.Vertex2.Position | item.entry.Item2.Vertex1.Position,
                                    candidate.Vertex2.Position | item.entry.Item2.Vertex2.Position }.Min() <= pairTolerance)
                            .Select(item => item.index)
                            .ToArray();
                        Action<string> traceNearby = trace;
                        if (traceNearby != null)
                            foreach (int nearbyIndex in nearbyIndices)
                            {
                                Edge nearby = open[nearbyIndex].Item2;
                                traceNearby("known closed-face nearby unmatched candidate faceIndex=" + Array.IndexOf(faces, open[nearbyIndex].Item1) +
                                    " surface=" + (open[nearbyIndex].Item1?.Surface?.GetType().Name ?? "null") +
                                    " curve=" + (nearby.Curve3D?.GetType().Name ?? "null") +
                                    " v1=" + nearby.Vertex1.Position + " v2=" + nearby.Vertex2.Position);
                            }
                        int unmatchedFaceIndex = Array.IndexOf(faces, open[candidateIndex].Item1);
                        var candidateBounds = open[candidateIndex].Item1.GetExtent(0.0);
                        double maximumUnmatchedCurveDeviation = 0.0;
                        try
                        {
                            // Largest distance from the curve start to 16 evenly spaced samples,
                            // showing whether the curve is collapsed; NaN if evaluation throws.
                            GeoPoint v1 = candidate.Curve3D.PointAt(0.0);
                            for (int sample = 1; sample <= 16; ++sample)
                                maximumUnmatchedCurveDeviation = Math.Max(maximumUnmatchedCurveDeviation, v1 | candidate.Curve3D.PointAt(sample / 16.0));
                        }
                        catch { maximumUnmatchedCurveDeviation = double.NaN; }
                        Action<string> traceUnmatched = trace;
                        if (traceUnmatched != null) traceUnmatched("known closed-face sew unmatched edge curve=" +
                            candidate.Curve3D.GetType().Name +
                            " face=" + open[candidateIndex].Item1.Surface.GetType().Name +
                            " faceIndex=" + unmatchedFaceIndex +
                            " extent=(" + candidateBounds.Xmin.ToString("G17") + "," + candidateBounds.Ymin.ToString("G17") + "," + candidateBounds.Zmin.ToString("G17") + ")-(" +
                            candidateBounds.Xmax.ToString("G17") + "," + candidateBounds.Ymax.ToString("G17") + "," + candidateBounds.Zmax.ToString("G17") + ")" +
                            " sampleSpread=" + maximumUnmatchedCurveDeviation.ToString("G17") +
                            " v1=" + candidate.Vertex1.Position + " v2=" + candidate.Vertex2.Position);
                        return null;
                    }
                    // With several confirmed partners, the one whose midpoint is closest to the
                    // candidate's midpoint wins; if even that is farther than 2*pairTolerance,
                    // sewing fails.
                    int bestOtherIndex = matches[0];
                    if (matches.Count > 1)
                    {
                        GeoPoint mid = candidate.Curve3D.PointAt(0.5);
                        double bestDeviation = double.MaxValue;
                        for (int matchIndex = 0; matchIndex < matches.Count; ++matchIndex)
                        {
                            int otherIndex = matches[matchIndex];
                            double deviation = mid | open[otherIndex].Item2.Curve3D.PointAt(0.5);
                            if (deviation < bestDeviation)
                            {
                                bestDeviation = deviation;
                                bestOtherIndex = otherIndex;
                            }
                        }
                        if (bestDeviation > pairTolerance * 2.0)
                            return null;
                    }
                    Edge other1 = open[bestOtherIndex].Item2;
                    Face owner2 = open[bestOtherIndex].Item1;
                    Action<string> traceMatchedBoundaryPair = trace;
                    if (traceMatchedBoundaryPair != null) traceMatchedBoundaryPair("known closed-face sew pair first=" + candidateIndex + "/" + Array.IndexOf(faces, open[candidateIndex].Item1) + ":" + candidate.GetHashCode() + " " + candidate.Vertex1.Position + "->" + candidate.Vertex2.Position + " second=" + bestOtherIndex + "/" + Array.IndexOf(faces, owner2) + ":" + other1.GetHashCode() + " " + other1.Vertex1.Position + "->" + other1.Vertex2.Position);
                    bool replaced = false;
                    // Both boundaries lie on one face, for example a seam, so the candidate edge
                    // becomes two-sided on that same face.
                    if (ReferenceEquals(open[candidateIndex].Item1, owner2))
                    {
                        double direct = Math.Max(candidate.Vertex1.Position | other1.Vertex1.Position, candidate.Vertex2.Position | other1.Vertex2.Position);
                        double reversedDeviation = Math.Max(candidate.Vertex1.Position | other1.Vertex2.Position, candidate.Vertex2.Position | other1.Vertex1.Position);
                        // Direction is decided by which endpoint pairing is closer; a tie counts
                        // as the same direction.
                        bool otherForward = direct <= reversedDeviation;
                        // The other boundary's 2D curve on the shared face is cloned for the
                        // candidate's new secondary side; a missing curve aborts.
                        ICurve2D otherBoundary = other1.Curve2D(owner2)?.Clone();
                        if (otherBoundary == null)
                            return null;
                        // The other edge's forward flag is reused, inverted when the two edges run
                        // in opposite directions.
                        bool otherReverse = other1.Forward(owner2);
                        if (!otherForward)
                            otherReverse = !otherReverse;
                        candidate.SetSecondary(owner2, otherBoundary, otherReverse);
                        // Vertices are merged and the other edge is detached from its vertices
                        // only if the face loop now refers to the candidate instead of other1.
                        replaced = owner2.IxviToReplaceBoundaryEdgeReference(other1, candidate);
                        if (replaced)
                        {
                            if (otherForward)
                            {
                                // Ends are merged in the pairing chosen above, for example
                                // candidate Vertex1 with other Vertex2 when the edges run
                                // opposite.
                                candidate.Vertex1.MergeWith(other1.Vertex1);
                                candidate.Vertex2.MergeWith(other1.Vertex2);
                            }
                            else
                            {
                                candidate.Vertex1.MergeWith(other1.Vertex2);
                                candidate.Vertex2.MergeWith(other1.Vertex1);
                            }
                            // After its loop slot is taken over, other1 is removed from its
                            // vertices' incident edge lists.
                            other1.Vertex1.RemoveEdge(other1);
                            other1.Vertex2.RemoveEdge(other1);
                            candidate.UpdateInterpolatedDualSurfaceCurve();
                        }
                    }
                    else
                    {
                        double forwardDeviation =
                            Math.Max(candidate.Vertex1.Position | other1.Vertex1.Position,
                                candidate.Vertex2.Position | other1.Vertex2.Position);
                        double reversedDeviation =
                            Math.Max(candidate.Vertex1.Position | other1.Vertex2.Position,
                                candidate.Vertex2.Position | other1.Vertex1.Position);
                        bool otherForward = forwardDeviation <= reversedDeviation;
                        // Coons, triangular-boundary and junction ruled faces are grouped
                        // together, so their stored boundary curve is preferred over the
                        // neighbour's.
                        bool candidateUsesCoonsBoundaryCurve =
                            open[candidateIndex].Item1?.Surface is CoonsBoundarySurface ||
                            open[candidateIndex].Item1?.Surface is TriangularBoundarySurface ||
                            (open[candidateIndex].Item1?.Surface is RuledSurface &&
                                junctionFaces.Contains(open[candidateIndex].Item1));
                        bool otherUsesCoonsBoundaryCurve =
                            owner2?.Surface is CoonsBoundarySurface ||
                            owner2?.Surface is TriangularBoundarySurface ||
                            (owner2?.Surface is RuledSurface && junctionFaces.Contains(owner2));
                        bool candidateUsesRollingFillet =
                            open[candidateIndex].Item1?.Surface is RollingBallFilletSurface;
                        bool ownerUsesRollingFillet = owner2?.Surface is RollingBallFilletSurface;
                        bool repairedRollingBoundary = false;
                        // Applies only under distributed junction patches when exactly one side is
                        // a rolling-ball fillet; the fillet edge is kept and the other face
                        // receives it.
                        if (allowDistributedJunctionPatches &&
                            candidateUsesRollingFillet != ownerUsesRollingFillet)
                        {
                            Edge roundedRollingBoundary =
                                candidateUsesRollingFillet ? candidate : other1;
                            Face receivingFace =
                                candidateUsesRollingFillet ? owner2 : open[candidateIndex].Item1;
                            Edge isolatedBoundary =
                                candidateUsesRollingFillet ? other1 : candidate;
                            // Example: radius 10 gives max(5e-5, 5e-6) = 5e-5; the floor of 5e-6
                            // applies for radii below 1.
                            double roundedCurveTolerance =
                                Math.Max(Math.Abs(radius) * 5e-6, 5e-6);
                            // How far the fillet edge's curve ends lie from its own vertices; both
                            // this and the fitted 2D residual must be within the tolerance.
                            double roundedMatch = Math.Max(
                                roundedRollingBoundary.Curve3D.StartPoint |
                                roundedRollingBoundary.Vertex1.Position,
                                roundedRollingBoundary.Curve3D.EndPoint |
                                roundedRollingBoundary.Vertex2.Position);
                            try
                            {
                                ICurve2D rollingReceiverCurve = null;
                                double rollingResidual = double.MaxValue;
                                ICurve2D existingRollingReceivingSeam =
                                    isolatedBoundary.Curve2D(receivingFace)?.Clone();
                                // The receiving face's stored 2D curve is tried first; only if
                                // that fit fails is a projection of the fillet curve onto the
                                // receiving surface tried.
                                bool usedStoredRollingSeam =
                                    TryFitReceivingPCurve(existingRollingReceivingSeam, out rollingReceiverCurve, out rollingResidual, roundedRollingBoundary, receivingFace, roundedCurveTolerance);
                                if (!usedStoredRollingSeam)
                                {
                                    ICurve2D derivedRollingReceiverCurve =
                                        receivingFace.Surface.GetProjectedCurve(roundedRollingBoundary.Curve3D, 0.0);
                                    TryFitReceivingPCurve(derivedRollingReceiverCurve, out rollingReceiverCurve, out rollingResidual, roundedRollingBoundary, receivingFace, roundedCurveTolerance);
                                }
                                if (rollingReceiverCurve != null &&
                                    roundedMatch <= roundedCurveTolerance &&
                                    rollingResidual <= roundedCurveTolerance)
                                {
                                    replaced =
                                        receivingFace.ReplaceEdgeKnownDirection(
                                            isolatedBoundary,
                                            roundedRollingBoundary,
                                            otherForward,
                                            true,
                                            pairTolerance,
                                            true,
                                            rollingReceiverCurve,
                                            true);
                                    // The rolling path counts only if the replacement succeeded;
                                    // otherwise the Coons or plain path below still runs.
                                    repairedRollingBoundary = replaced;
                                    trace?.Invoke(
                                        "known closed-face rolling boundary preserved endpointError=" +
                                        roundedMatch.ToString("G17") +
                                        " receivingResidual=" +
                                        rollingResidual.ToString("G17") +
                                        " receivingSurface=" +
                                        receivingFace.Surface.GetType().Name +
                                        " storedPCurve=" + usedStoredRollingSeam +
                                        " replaced=" + replaced);
                                }
                            }
                            catch
                            {
                                // Any exception from fitting or replacement falls through to the
                                // ordinary sewing path.
                                repairedRollingBoundary = false;
                            }
                        }
                        if (!repairedRollingBoundary)
                        {
                            if (candidateUsesCoonsBoundaryCurve || otherUsesCoonsBoundaryCurve)
                            {
                                // When both sides are Coons-like, the candidate's edge is the one
                                // kept.
                                Edge coonsEdge = candidateUsesCoonsBoundaryCurve ? candidate : other1;
                                Face coonsOwner = candidateUsesCoonsBoundaryCurve ? open[candidateIndex].Item1 : owner2;
                                Face otherCoonsOwner = candidateUsesCoonsBoundaryCurve ? owner2 : open[candidateIndex].Item1;
                                Edge otherCoonsEdge = candidateUsesCoonsBoundaryCurve ? other1 : candidate;
                                bool coonsForward = otherForward;
                                double coonsSurfaceResidual = 0.0;
                                // The kept curve must exist and lie on both faces, either as an
                                // exact boundary of a triangular surface within 2*pairTolerance or
                                // as checked by gts; the residual reported is the larger of the
                                // two gts residuals.
                                bool coonsStored = coonsEdge.Curve3D != null;
                                TriangularBoundarySurface exactCoonsSurface = coonsOwner.Surface as TriangularBoundarySurface;
                                bool coonsCurveInOwnerSurfaceData = exactCoonsSurface != null &&
                                    exactCoonsSurface.ContainsExactBoundary(coonsEdge.Curve3D, pairTolerance * 2.0);
                                TriangularBoundarySurface exactOtherCoonsSurface = otherCoonsOwner.Surface as TriangularBoundarySurface;
                                bool coonsCurveInOtherSurfaceData = exactOtherCoonsSurface != null &&
                                    exactOtherCoonsSurface.ContainsExactBoundary(coonsEdge.Curve3D, pairTolerance * 2.0);
                                double ownerCoonsResidual = 0.0;
                                double peerCoonsResidual = 0.0;
                                bool coonsOnOwnerSurface = coonsCurveInOwnerSurfaceData ||
                                    gts(coonsEdge.Curve3D, coonsEdge, coonsOwner, out ownerCoonsResidual);
                                bool coonsOnPeerSurface = coonsCurveInOtherSurfaceData ||
                                    gts(coonsEdge.Curve3D, otherCoonsEdge, otherCoonsOwner, out peerCoonsResidual);
                                coonsSurfaceResidual = Math.Max(ownerCoonsResidual, peerCoonsResidual);
                                coonsStored = coonsStored && coonsOnOwnerSurface && coonsOnPeerSurface;
                                // When the curve is rejected, a triangular surface on either side
                                // aborts the sewing; otherwise the other edge is simply replaced
                                // with the candidate on owner2.
                                if (!coonsStored)
                                {
                                    Action<string> traceCoonsRejected = trace;
                                    if (traceCoonsRejected != null) traceCoonsRejected("known closed-face exact patch boundary rejected authoritativeSurface=" + coonsOwner.Surface.GetType().Name + " receivingSurface=" + otherCoonsOwner.Surface.GetType().Name + " authoritativeStored=" + coonsCurveInOwnerSurfaceData + " receivingStored=" + coonsCurveInOtherSurfaceData + " edge=" + coonsEdge.Vertex1.Position + "->" + coonsEdge.Vertex2.Position + " surfaceResidual=" + coonsSurfaceResidual.ToString("G17"));
                                    if (coonsOwner.Surface is TriangularBoundarySurface || otherCoonsOwner.Surface is TriangularBoundarySurface)
                                        return null;
                                    replaced = owner2.ReplaceEdge(other1, candidate, pairTolerance);
                                    Action<string> tracePlanarCoonsReplacement = trace;
                                    if (tracePlanarCoonsReplacement != null) tracePlanarCoonsReplacement("known closed-face legacy Coons boundary uses dual-surface sewing");
                                }
                                else
                                {
                                    // The Coons edge replaces the receiving face's edge with the
                                    // known direction, keeping the Coons curve as the shared
                                    // geometry.
                                    replaced = otherCoonsOwner.ReplaceEdgeKnownDirection(
                                        otherCoonsEdge, coonsEdge, coonsForward, true, pairTolerance,
                                        false, null, true);
                                    if (replaced)
                                    {
                                        ICurve2D normalizedCurve = coonsEdge.Curve2D(otherCoonsOwner)?.Clone();
                                        Vertex normalizedStart = coonsEdge.StartVertex(otherCoonsOwner);
                                        Vertex normalizedEnd = coonsEdge.EndVertex(otherCoonsOwner);
                                        if (normalizedCurve == null || normalizedStart == null || normalizedEnd == null)
                                            return null;
                                        // Compares the summed end distances of the receiving 2D
                                        // curve in both directions. Example: direct 0.4 against
                                        // reversed 0.001 flips the clone so its start maps to the
                                        // start vertex.
                                        double normalizedDirect = (otherCoonsOwner.Surface.PointAt(normalizedCurve.StartPoint) | normalizedStart.Position) +
                                            (otherCoonsOwner.Surface.PointAt(normalizedCurve.EndPoint) | normalizedEnd.Position);
                                        double normalizedReversed = (otherCoonsOwner.Surface.PointAt(normalizedCurve.StartPoint) | normalizedEnd.Position) +
                                            (otherCoonsOwner.Surface.PointAt(normalizedCurve.EndPoint) | normalizedStart.Position);
                                        bool normalizedNeedsReversal = normalizedReversed < normalizedDirect;
                                        if (normalizedNeedsReversal)
                                            normalizedCurve.Reverse();
                                        bool normalizedForward = coonsEdge.Forward(otherCoonsOwner);
                                        // The corrected curve is written back to whichever side
                                        // belongs to the receiving face, keeping the edge's
                                        // forward flag; if neither side does, sewing fails.
                                        if (ReferenceEquals(coonsEdge.PrimaryFace, otherCoonsOwner))
                                            coonsEdge.SetPrimary(otherCoonsOwner, normalizedCurve, normalizedForward);
                                        else if (ReferenceEquals(coonsEdge.SecondaryFace, otherCoonsOwner))
                                            coonsEdge.SetSecondary(otherCoonsOwner, normalizedCurve, normalizedForward);
                                        else
                                            return null;
                                        Action<string> traceNormalizedCoonsPCurve = trace;
                                        if (traceNormalizedCoonsPCurve != null) traceNormalizedCoonsPCurve("known closed-face exact patch receiving pcurve normalized reversed=" + normalizedNeedsReversal + " direct=" + normalizedDirect.ToString("G17") + " reverse=" + normalizedReversed.ToString("G17") + " forward=" + normalizedForward);
                                    }
                                    Action<string> tracePreservedCoonsBoundary = trace;
                                    if (tracePreservedCoonsBoundary != null) tracePreservedCoonsBoundary("known closed-face exact patch boundary preserved curve=" + coonsEdge.Curve3D.GetType().Name + " residual=" + coonsSurfaceResidual.ToString("G17"));
                                }
                            }
                            else
                            {
                                // Plain case: owner2's boundary other1 is replaced by the
                                // candidate edge within pairTolerance.
                                replaced = owner2.ReplaceEdge(other1, candidate, pairTolerance);
                            }
                        }
                    }
                    // A failed replacement on any path ends the sewing with null.
                    if (!replaced)
                        return null;
                    // Both indices are marked so neither is offered as a partner again.
                    completedPairs[candidateIndex] = true;
                    completedPairs[bestOtherIndex] = true;
                    ++stitched;
                }
                // Each face is cleaned, its periodic 2D curves are normalized, and it is validated
                // strictly. An invalid face gets two more repair tries: one with NormalizeLoopPCurveDirections and gty, then
                // one with gpf.
                bool validAllFaces = true;
                for (int faceIndex = 0; faceIndex < faces.Length; ++faceIndex)
                {
                    Face sewFace = faces[faceIndex];
                    // gtt is called on the outline and each hole; for a null face it receives null
                    // edges and the rest of the pass is skipped.
                    gtt(sewFace, sewFace?.OutlineEdges);
                    if (sewFace != null)
                    {
                        for (int holeIndex = 0; holeIndex < sewFace.HoleCount; ++holeIndex)
                            gtt(sewFace, sewFace.HoleEdges(holeIndex));
                        string normalizationDiagnostic;
                        // A failed periodic 2D normalization is only traced; strict validation
                        // below decides whether the face passes.
                        if (!sewFace.IxviToNormalizePeriodicBoundaryPCurves(pairTolerance, out normalizationDiagnostic))
                            trace?.Invoke("known closed-face periodic pcurve normalization failed index=" +
                                faceIndex + " surface=" + (sewFace.Surface?.GetType().Name ?? "null") +
                                " reason=" + normalizationDiagnostic);
                        // Coons junction faces always go through NormalizeLoopPCurveDirections, even when they are valid.
                        if (sewFace.Surface is CoonsBoundarySurface && junctionFaces.Contains(sewFace))
                        {
                            // Done before validation, so these faces are checked with their loop
                            // directions already normalized.
                            NormalizeLoopPCurveDirections(sewFace, sewFace.OutlineEdges);
                            for (int holeIndex = 0; holeIndex < sewFace.HoleCount; ++holeIndex)
                                NormalizeLoopPCurveDirections(sewFace, sewFace.HoleEdges(holeIndex));
                        }
                        string validationDiagnostic;
                        bool validSewFace = RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                            sewFace, pairTolerance, out validationDiagnostic);
                        // First repair try: loop directions are normalized again, gty is called,
                        // and the face is validated again.
                        if (!validSewFace)
                        {
                            NormalizeLoopPCurveDirections(sewFace, sewFace.OutlineEdges);
                            for (int holeIndex = 0; holeIndex < sewFace.HoleCount; ++holeIndex)
                                NormalizeLoopPCurveDirections(sewFace, sewFace.HoleEdges(holeIndex));
                            gty(sewFace);
                            validSewFace = RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                                sewFace, pairTolerance, out validationDiagnostic);
                        }
                        // gpf receives the last diagnostic; the face is validated again only if
                        // gpf returns true.
                        if (!validSewFace && gpf(sewFace, validationDiagnostic))
                            validSewFace = RalveLin.GeoObject.BRepDiagnostics.ValidateFaceLoopsStrict(
                                sewFace, pairTolerance, out validationDiagnostic);
                        // A face still invalid has its outline traced and is offered to gtv; a
                        // successful split restarts gpc on the returned faces.
                        if (!validSewFace)
                        {
                            trace?.Invoke("known closed-face invalid before cylinder split index=" + faceIndex + " surface=" + (sewFace.Surface?.GetType().Name ?? "null") + ": " + validationDiagnostic);
                            Edge[] preSplitEdges = sewFace.OutlineEdges;
                            for (int edgeDiagnosticIndex = 0; edgeDiagnosticIndex < preSplitEdges.Length; ++edgeDiagnosticIndex)
                            {
                                Edge diagnosticEdge = preSplitEdges[edgeDiagnosticIndex];
                                ICurve2D diagnostic2D = diagnosticEdge?.Curve2D(sewFace);
                                trace?.Invoke("known closed-face pre-split outline[" + edgeDiagnosticIndex + "] edge=" +
                                    (diagnosticEdge?.GetHashCode().ToString() ?? "null") +
                                    " curve=" + (diagnosticEdge?.Curve3D?.GetType().Name ?? "null") +
                                    " pcurve=" + (diagnostic2D?.GetType().Name ?? "null") +
                                    " forward=" + (diagnosticEdge != null ? diagnosticEdge.Forward(sewFace).ToString() : "null") +
                                    " start=" + diagnosticEdge?.StartVertex(sewFace)?.Position +
                                    " end=" + diagnosticEdge?.EndVertex(sewFace)?.Position +
                                    " uv=" + diagnostic2D?.StartPoint + "->" + diagnostic2D?.EndPoint);
                            }
                            Face[] splitFaces;
                            if (gtv(sewFace, faceIndex, out splitFaces))
                                return gpc(splitFaces);
                            // The loop continues over the remaining faces so every invalid face is
                            // reported, but the result is null.
                            validAllFaces = false;
                            string extentDescription = "extent=unavailable";
                            // The extent is computed inside a try so a failing extent still lets
                            // the trace print the other details.
                            try
                            {
                                BoundingCube invalidExtent = sewFace.GetExtent(0.0);
                                extentDescription = "extent=(" + invalidExtent.Xmin.ToString("G17") + "," + invalidExtent.Ymin.ToString("G17") + "," + invalidExtent.Zmin.ToString("G17") + ")-(" +
                                    invalidExtent.Xmax.ToString("G17") + "," + invalidExtent.Ymax.ToString("G17") + "," + invalidExtent.Zmax.ToString("G17") + ")";
                            }
                            catch
                            {
                            }
                            trace?.Invoke("known closed-face invalid sewn face index=" + faceIndex + " surface=" + (sewFace.Surface?.GetType().Name ?? "null") + " " + extentDescription + ": " + validationDiagnostic);
                            List<RalveLin.GeoObject.BRepWire2DLoop> cylinderPreviewLoops;
                            RalveLin.GeoObject.BRepFaceLoopValidationReport cylinderPreviewReport;
                            // For a hole-free cylindrical face, a loop build with local splits is
                            // tried and only traced; it does not change the face.
                            if ((sewFace.Surface is RalveLin.GeoObject.CylindricalSurface) &&
                                sewFace.HoleCount == 0 &&
                                RalveLin.GeoObject.BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplits(sewFace, sewFace.OutlineEdges, endpointTolerance, out cylinderPreviewLoops, out cylinderPreviewReport))
                            {
                                trace?.Invoke("known closed-face cylinder split preview loops=" + cylinderPreviewLoops.Count + " report=" + cylinderPreviewReport);
                                for (int previewLoopIndex = 0; previewLoopIndex < cylinderPreviewLoops.Count; ++previewLoopIndex)
                                {
                                    RalveLin.GeoObject.BRepWire2DLoop previewLoop = cylinderPreviewLoops[previewLoopIndex];
                                    trace?.Invoke("known closed-face cylinder split preview[" + previewLoopIndex + "] edges=" + previewLoop.Edges.Length +
                                        " signedArea=" + previewLoop.SignedArea.ToString("G17") +
                                        " reversed=" + string.Join(",", previewLoop.Reversed.Select(reversed => reversed ? "1" : "0").ToArray()));
                                }
                            }
                            Edge[] invalidOutline = sewFace.OutlineEdges;
                            for (int edgeDiagnosticIndex = 0; edgeDiagnosticIndex < invalidOutline.Length; ++edgeDiagnosticIndex)
                            {
                                Edge diagnosticEdge = invalidOutline[edgeDiagnosticIndex];
                                ICurve2D diagnostic2D = diagnosticEdge.Curve2D(sewFace);
                                Face diagnosticOtherFace = ReferenceEquals(diagnosticEdge.PrimaryFace, sewFace) ? diagnosticEdge.SecondaryFace : diagnosticEdge.PrimaryFace;
                                trace?.Invoke("known closed-face invalid outline[" + edgeDiagnosticIndex + "] curve=" + (diagnosticEdge.Curve3D?.GetType().Name ?? "null") + " otherFaceIndex=" + Array.IndexOf(faces, diagnosticOtherFace) + " otherSurface=" + (diagnosticOtherFace?.Surface?.GetType().Name ?? "null") + " start=" + diagnosticEdge.StartVertex(sewFace)?.Position + " end=" + diagnosticEdge.EndVertex(sewFace)?.Position + " uv=" + diagnostic2D?.StartPoint + "->" + diagnostic2D?.EndPoint);
                            }
                        }
                    }
                }
                // The shell is built from all faces but returned only if it has no open edges and
                // every face passed validation.
                Shell stitchedShell = Shell.Construct();
                stitchedShell.SetFaces(faces);
                Edge[] remainingOpenEdges = stitchedShell.OpenEdges;
                Action<string> traceRemaining = trace;
                if (traceRemaining != null) traceRemaining("known closed-face sew paired=" + stitched + " open=" + remainingOpenEdges.Length);
                for (int openIndex = 0; openIndex < remainingOpenEdges.Length; ++openIndex)
                {
                    Edge openEdge = remainingOpenEdges[openIndex];
                    Action<string> traceOpen = trace;
                    if (traceOpen != null) traceOpen("known closed-face remaining open index=" + openIndex + " curve=" + (openEdge.Curve3D?.GetType().Name ?? "null") + " primary=" + (openEdge.PrimaryFace?.Surface?.GetType().Name ?? "null") + " secondary=" + (openEdge.SecondaryFace?.Surface?.GetType().Name ?? "null") + " v1=" + openEdge.Vertex1?.Position + " v2=" + openEdge.Vertex2?.Position);
                }
                // Either leftover open edges or any invalid face discards the built shell and
                // returns null.
                if (remainingOpenEdges.Length != 0 || !validAllFaces) return null;
                return stitchedShell;
            }
        }
    }
}
