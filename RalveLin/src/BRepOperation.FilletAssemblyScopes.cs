/*
 * Holds small comparison scopes used while splitting faces and matching holes, plus
 * FilletAssemblyScope, which carries the state shared across one fillet assembly. Much of that
 * state is bookkeeping for rail edges, kept in five registries: knownIntersections,
 * curvedJunctionRailsBySupport, unregisteredJunctionRailOwnersBySupport,
 * tangentRailsBySelectedEdge and finalFilletStripes. A rail's class (construction-only, pending or
 * consumed calculation, retired, or live physical) comes from several HashSets together with marks
 * on its curve. FindTangentRail picks rails by a proximity-dominated score, and replacement or
 * retirement rewrites every registry so that stale rails drop out. Tracing goes through the
 * optional trace delegate, and stage timing goes to standard error when a stopwatch is set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;
using Wintellect.PowerCollections;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class SectionBorderScope
        {
            /// <summary>
            /// Samples the section curve at parameter i/16, so i from 0 to 16 walks it from start
            /// to end (i = 8 is the midpoint), and returns the nearest accounted border distance;
            /// Enumerable.Min throws on an empty accountedBorders.
            /// </summary>
            internal double BorderDistanceAt(int i)
            {
                return gjx.accountedBorders.Min(c => c.DistanceTo(section.Curve3D.PointAt(i / 16d)));
            }
        }

        private sealed class HoleLookupScope
        {
            public List<Edge> hole;

            internal bool MatchesHole(Pair<List<Edge>, ICurve2D[]> existing)
            {
                // Set equality ignores order and repeats, so a stored hole [a, b, c] matches [c,
                // a, b] and also [a, a, b, c].
                return new HashSet<Edge>(existing.First).SetEquals(hole);
            }
        }

        private sealed class HoleMatchScope
        {
            /// <summary>
            /// The value pairs the hole's edge list with its 2D curves; the double key is not read
            /// by these methods.
            /// </summary>
            public KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>> hole;
            public xv splitScope;

            internal bool IsSameHole(int index)
            {
                // Compares the edges of hole number index of the face being split with the stored
                // hole edges, as sets.
                return new HashSet<Edge>(splitScope.faceToSplit.HoleEdges(index)).SetEquals(hole.Value.First);
            }

            internal bool IntersectsHole(ICurve2D outer)
            {
                // True only if outer meets some inner curve at a point whose parameters lie on
                // both curves, so crossings of their extensions are ignored.
                return hole.Value.Second.Any(inner => outer.Intersect(inner).Any(ip => outer.IsParameterOnCurve(ip.par1) && inner.IsParameterOnCurve(ip.par2)));
            }
        }

        private sealed partial class FilletAssemblyScope
        {
            /// <summary>
            /// When null, TraceStage prints nothing; the trace delegate is unaffected.
            /// </summary>
            public Stopwatch assemblyStageStopwatch;
            /// <summary>
            /// Optional; every call site uses ?.Invoke, so a null delegate silences all rail and
            /// junction tracing.
            /// </summary>
            public Action<string> trace;
            public List<Face> junctionFaces;
            /// <summary>
            /// Each value is read as (support face, raw face) by FindTangentRail; the order of the
            /// tuple matters.
            /// </summary>
            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;
            public double endpointTolerance;
            public double radius;
            public double localPrecision;
            /// <summary>
            /// Rails once seen or marked as construction-only; entries are added but never removed
            /// here, so the class sticks.
            /// </summary>
            public HashSet<Edge> everConstructionOnlyRails;
            public HashSet<Edge> retiredConstructionRails;
            /// <summary>
            /// Consumed calculation rails stay here as tombstones, so they count as neither usable
            /// nor live even if the edge still exists.
            /// </summary>
            public HashSet<Edge> consumedCalculationRailTombstones;
            public HashSet<Edge> pendingJunctionCalculationRails;
            public Dictionary<Face, List<Edge>> curvedJunctionRailsBySupport;
            public Dictionary<Face, Dictionary<Edge, Face>> unregisteredJunctionRailOwnersBySupport;
            /// <summary>
            /// Arrays keep their length; ReplaceRailRegistrations can leave null slots in them.
            /// </summary>
            public Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge;
            /// <summary>
            /// May be null; every method that reads it checks first.
            /// </summary>
            public Dictionary<Edge, IxviToFilletStripeData> finalFilletStripes;
            public HashSet<Face> calculationOnlyJunctionFaces;
            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;
            public Edge[] selectedEdges;
            public bool allowDistributedJunctionPatches;
            public bool exactCurvedTopologyMode;
            public bool allowCurvedCommonSupport;
            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;
            public bool allowClosedSmoothLoop;
            public bool allowMixedOpenSmoothChain;
            public Face directClosedCommonSupport;
            public Dictionary<Face, Face> transactionFaces;
            public Dictionary<Edge, Edge> transactionEdges;
            public bool allowCoonsRootSupport;
            public Dictionary<Edge, Vertex> consumedBoundaryEndpoints;
            public Dictionary<Face, Face> directReplacementFacesByFace;
            public HashSet<Edge> curvedJunctionRailsConsumedByStripeOnSupport;
            public Dictionary<Face, List<SimpleShape>> cutsByFace;
            public Shell sourceShell;
            public HashSet<Edge> exactStripeSupportBoundariesProtectedFromPaving;
            public List<Face> assembledFaces;
            public bool practicalJunctionPatchAttempted;

            internal void TraceStage(string stage)
            {
                if (assemblyStageStopwatch == null) return;
                // Timing comes from the stopwatch's elapsed milliseconds, not from the trace
                // delegate, and goes straight to standard error.
                Console.Error.WriteLine("[Fillet assembly +" + assemblyStageStopwatch.ElapsedMilliseconds.ToString() + "ms] " + stage);
            }

            internal Shell RejectPlanarOpenChain(string reason)
            {
                // Always returns null after tracing, so a Shell-returning caller can reject with a
                // single return statement.
                trace?.Invoke("planar open-chain assembly rejected: " + reason);
                return null;
            }

            internal void TraceJunctionFaces(string stage)
            {
                // Gated by the global trace flag as well as the delegate: nothing is logged unless
                // both are active.
                if (!IxviToTraceFilletEnabled) return;
                for (int junctionIndex = 0; junctionIndex < junctionFaces.Count; junctionIndex++)
                {
                    Face junction = junctionFaces[junctionIndex];
                    trace?.Invoke(stage + " junction=" + junctionIndex.ToString()
                        + " hash=" + (junction?.GetHashCode().ToString() ?? "null")
                        + " surface=" + (junction?.Surface?.GetType().Name ?? "null")
                        + " all=" + (junction?.AllEdges?.Length.ToString() ?? "0")
                        + " outline=" + (junction?.OutlineEdges?.Length.ToString() ?? "0"));
                    // A null junction still gets a summary line (hash "null", counts "0") but no
                    // per-edge lines.
                    if (junction != null)
                    {
                        int edgeIndex = 0;
                        foreach (Edge edge in junction.AllEdges)
                        {
                            trace?.Invoke(stage + " junction=" + junctionIndex.ToString()
                                + " edge=" + edgeIndex.ToString()
                                + " hash=" + (edge?.GetHashCode().ToString() ?? "null")
                                + " curve=" + (edge?.Curve3D?.GetType().Name ?? "null")
                                + " owners=" + (edge?.PrimaryFace?.GetHashCode().ToString() ?? "null")
                                + "/" + (edge?.SecondaryFace?.GetHashCode().ToString() ?? "null"));
                            edgeIndex++;
                        }
                    }
                }
            }

            internal Edge FindTangentRail(Edge selectedEdge, Face rawFace, Face supportFace)
            {
                // One proximity scope is shared by both passes below, so DistanceFromSelectedEdge
                // works against the same selected edge each time.
                EdgeProximityScope proximityScope = new EdgeProximityScope { selectedEdge = selectedEdge };
                // The direction is the chord between the end vertices, not a tangent; a closed or
                // degenerate edge has a null chord and yields no rail.
                GeoVector direction = selectedEdge.Vertex2.Position - selectedEdge.Vertex1.Position;
                if (direction.IsNullVector()) return null;
                direction.Norm();
                Edge best = null;
                double bestScore = double.MinValue;
                string supportHash = supportFace?.GetHashCode().ToString() ?? "null";
                string rawHash = rawFace?.GetHashCode().ToString() ?? "null";
                foreach (KeyValuePair<Edge, Tuple<Face, Face>> known in knownIntersections)
                {
                    Edge candidate = known.Key;
                    // Only entries registered for exactly this support and raw face pair, by
                    // reference and in that order, are candidates in this first pass.
                    if (candidate?.Curve3D != null && known.Value != null && ReferenceEquals(known.Value.Item1, supportFace) && ReferenceEquals(known.Value.Item2, rawFace))
                    {
                        GeoVector candidateDirection = candidate.Vertex2.Position - candidate.Vertex1.Position;
                        if (candidateDirection.IsNullVector()) continue;
                        // Alignment is only traced; it does not enter the score.
                        double alignment = System.Math.Abs(direction * candidateDirection.Normalized);
                        // Span is the length of the candidate's chord projected onto the selected
                        // direction.
                        double span = System.Math.Abs((candidate.Vertex2.Position - candidate.Vertex1.Position) * direction);
                        double proximity = DistanceFromSelectedEdge(candidate, ref proximityScope);
                        trace?.Invoke("tangent rail candidate known selected=" + selectedEdge.GetHashCode().ToString()
                            + " support=" + supportHash
                            + " raw=" + rawHash
                            + " candidate=" + candidate.GetHashCode().ToString()
                            + " alignment=" + alignment.ToString("G17")
                            + " span=" + span.ToString("G17")
                            + " proximity=" + proximity.ToString("G17")
                            + " owners=" + (candidate.PrimaryFace?.GetHashCode().ToString() ?? "null")
                            + "/" + (candidate.SecondaryFace?.GetHashCode().ToString() ?? "null")
                            + " endpoints=" + candidate.Vertex1.Position.ToString()
                            + "->" + candidate.Vertex2.Position.ToString());
                        // Proximity dominates: with proximity 0.01 and span 5 the score is -10 + 5
                        // = -5, while proximity 0.002 and span 1 gives -2 + 1 = -1, so the closer,
                        // shorter rail wins; with strict > a tie keeps the earlier candidate.
                        double score = -proximity * 1000d + span;
                        if (score > bestScore)
                        {
                            bestScore = score;
                            best = candidate;
                        }
                    }
                }
                // Any known intersection wins outright; the raw face boundary is searched only
                // when none matched.
                if (best != null) return best;
                // The second pass samples each boundary edge at the start, middle and end of its
                // 0..1 parameter range.
                double[] parameters = new double[] { 0d, 0.5, 1d };
                // This pass dereferences rawFace and supportFace directly, so both must be
                // non-null to reach it.
                foreach (Edge candidate in rawFace.AllEdges)
                {
                    if (candidate?.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null) continue;
                    GeoVector candidateDirection = candidate.Vertex2.Position - candidate.Vertex1.Position;
                    if (candidateDirection.IsNullVector()) continue;
                    double alignment = System.Math.Abs(direction * candidateDirection.Normalized);
                    double residual = 0d;
                    for (int i = 0; i < parameters.Length; i++)
                    {
                        GeoPoint onRail = candidate.Curve3D.PointAt(parameters[i]);
                        // Projects the rail point onto the support surface and evaluates it back,
                        // giving the foot point used to measure the gap.
                        GeoPoint onSupport = supportFace.Surface.PointAt(supportFace.Surface.PositionOf(onRail));
                        // The residual is the largest point-to-surface distance over the three
                        // samples.
                        residual = System.Math.Max(residual, onRail | onSupport);
                    }
                    trace?.Invoke("tangent rail boundary audit selected=" + selectedEdge.GetHashCode().ToString()
                        + " support=" + supportHash
                        + " raw=" + rawHash
                        + " candidate=" + candidate.GetHashCode().ToString()
                        + " alignment=" + alignment.ToString("G17")
                        + " residual=" + residual.ToString("G17")
                        + " endpoints=" + candidate.Vertex1.Position.ToString()
                        + "->" + candidate.Vertex2.Position.ToString());
                    // Edges that leave the support by more than endpointTolerance at any sample
                    // are not rails on it and are skipped.
                    if (residual > endpointTolerance) continue;
                    double span = System.Math.Abs(candidateDirection * direction);
                    double proximity = DistanceFromSelectedEdge(candidate, ref proximityScope);
                    trace?.Invoke("tangent rail candidate boundary selected=" + selectedEdge.GetHashCode().ToString()
                        + " support=" + supportHash
                        + " raw=" + rawHash
                        + " candidate=" + candidate.GetHashCode().ToString()
                        + " alignment=" + alignment.ToString("G17")
                        + " span=" + span.ToString("G17")
                        + " proximity=" + proximity.ToString("G17")
                        + " endpoints=" + candidate.Vertex1.Position.ToString()
                        + "->" + candidate.Vertex2.Position.ToString());
                    double score = -proximity * 1000d + span;
                    if (score > bestScore)
                    {
                        bestScore = score;
                        best = candidate;
                    }
                }
                // Null when neither pass produced a candidate.
                return best;
            }

            internal bool IsPhysicallyUsableRail(Edge rail)
            {
                if (rail?.Curve3D == null) return false;
                // Curves tagged as physical curved junction rails are judged by their end-to-end
                // chord; a tagged rail missing a vertex falls through to the length test.
                if (rail.Curve3D is IGeoObject geoObject && geoObject.UserData.ContainsData(IxviToPhysicalCurvedJunctionRailKey) && rail.Vertex1 != null && rail.Vertex2 != null)
                {
                    double chord = rail.Vertex1.Position | rail.Vertex2.Position;
                    // The threshold is the larger of 100·Precision.eps and |radius|·1e-8; with
                    // radius 5 the radius term is 5e-8.
                    double minimum = System.Math.Max(Precision.eps * 100d, System.Math.Abs(radius) * 1e-08);
                    return double.IsFinite(chord) && chord > minimum;
                }
                // Untagged rails need a finite length above localPrecision; any exception while
                // computing the length counts as unusable.
                try
                {
                    double length = rail.Curve3D.Length;
                    return double.IsFinite(length) && length > localPrecision;
                }
                catch
                {
                    return false;
                }
            }

            internal bool IsUsableLiveRail(Edge rail)
            {
                // Live means physically usable and not tombstoned as a consumed calculation rail.
                return IsPhysicallyUsableRail(rail) && !IsConsumedCalculationRail(rail);
            }

            internal bool IsConstructionOnlyRail(Edge rail)
            {
                if (rail == null) return false;
                // A rail whose curve carries the construction-only mark is cached in the set, so
                // it stays construction-only even if the curve later changes.
                if (IxviToIsConstructionOnlyRail(rail.Curve3D))
                {
                    everConstructionOnlyRails.Add(rail);
                    return true;
                }
                return everConstructionOnlyRails.Contains(rail) || retiredConstructionRails.Contains(rail);
            }

            internal void MarkConstructionOnlyRail(Edge rail)
            {
                if (rail?.Curve3D == null) return;
                everConstructionOnlyRails.Add(rail);
                // Both the set and the curve are marked, so checks through either the edge or its
                // curve agree afterwards.
                IxviToMarkConstructionOnlyRail(rail.Curve3D);
            }

            internal bool IsConsumedCalculationRail(Edge rail)
            {
                return rail != null && consumedCalculationRailTombstones.Contains(rail);
            }

            internal bool IsConstructionRail(Edge rail)
            {
                if (rail == null) return false;
                // Membership in any registry set wins first, even over a physical curved junction
                // tag on the curve.
                if (everConstructionOnlyRails.Contains(rail) || retiredConstructionRails.Contains(rail) || pendingJunctionCalculationRails.Contains(rail) || consumedCalculationRailTombstones.Contains(rail))
                    return true;
                // A physical curved junction rail that was never registered in any construction or
                // calculation set is kept as live, even if IsCalculationMarkedRail would classify it otherwise.
                if (rail.Curve3D != null && IxviToIsPhysicalCurvedJunctionRail(rail.Curve3D)) return false;
                return IsConstructionOnlyRail(rail) || IsCalculationMarkedRail(rail);
            }

            internal bool IsConstructionOrCalculationRail(Edge rail)
            {
                return IsConstructionRail(rail) || rail != null && (pendingJunctionCalculationRails.Contains(rail) || IsConsumedCalculationRail(rail));
            }

            internal bool IsLivePhysicalCurvedJunctionRail(Edge rail)
            {
                // Requires the physical curved junction tag, a usable curve and no construction or
                // calculation classification at all.
                if (!(rail?.Curve3D is IGeoObject geoObject) || !geoObject.UserData.ContainsData(IxviToPhysicalCurvedJunctionRailKey)) return false;
                return IsUsableLiveRail(rail) && !IsConstructionOrCalculationRail(rail);
            }

            internal int RemoveConstructionOnlyRails(string stage)
            {
                int removed = 0;
                // Keys are copied to an array first, because removing from a Dictionary while
                // enumerating it throws.
                Edge[] staleIntersections = knownIntersections.Keys.Where(edge => IsConstructionOrCalculationRail(edge)).ToArray();
                foreach (Edge edge in staleIntersections)
                {
                    if (knownIntersections.Remove(edge)) removed++;
                }
                foreach (List<Edge> rails in curvedJunctionRailsBySupport.Values)
                {
                    // Only three registries are purged; tangentRailsBySelectedEdge and
                    // finalFilletStripes keep their references.
                    removed += rails.RemoveAll(edge => IsConstructionOrCalculationRail(edge));
                }
                foreach (Dictionary<Edge, Face> owners in unregisteredJunctionRailOwnersBySupport.Values)
                {
                    Edge[] staleOwners = owners.Keys.Where(edge => IsConstructionOrCalculationRail(edge)).ToArray();
                    foreach (Edge edge in staleOwners)
                    {
                        if (owners.Remove(edge)) removed++;
                    }
                }
                // The count sums entries removed across all three registries, so a rail listed in
                // two of them adds 2.
                if (removed > 0) trace?.Invoke("construction-only rails removed stage=" + stage + " count=" + removed.ToString());
                return removed;
            }

            /// <summary>
            /// Rewrites every reference to oldRail, by reference equality, across all five
            /// registries; a null replacement clears list and array slots instead.
            /// </summary>
            internal int ReplaceRailRegistrations(Edge oldRail, Edge replacementRail)
            {
                if (oldRail == null) return 0;
                int changes = 0;
                if (knownIntersections.TryGetValue(oldRail, out Tuple<Face, Face> faces))
                {
                    // The old key stays in knownIntersections; only an entry for the replacement
                    // is added, and an existing entry for it is not overwritten.
                    if (replacementRail != null && !knownIntersections.ContainsKey(replacementRail)) knownIntersections.Add(replacementRail, faces);
                    changes++;
                }
                foreach (List<Edge> rails in curvedJunctionRailsBySupport.Values)
                {
                    if (rails == null) continue;
                    for (int i = 0; i < rails.Count; i++)
                    {
                        if (!ReferenceEquals(rails[i], oldRail)) continue;
                        // i-- re-examines the slot after RemoveAt shifts the list; when the
                        // replacement is already present the old entry is dropped rather than
                        // duplicated.
                        if (replacementRail == null) rails.RemoveAt(i--);
                        else if (rails.Any(candidate => ReferenceEquals(candidate, replacementRail))) rails.RemoveAt(i--);
                        else rails[i] = replacementRail;
                        changes++;
                    }
                }
                foreach (Dictionary<Edge, Face> owners in unregisteredJunctionRailOwnersBySupport.Values)
                {
                    if (owners != null && owners.TryGetValue(oldRail, out Face owner))
                    {
                        // As with knownIntersections, the old owner entry is left and an existing
                        // replacement entry keeps its owner.
                        if (replacementRail != null && !owners.ContainsKey(replacementRail)) owners.Add(replacementRail, owner);
                        changes++;
                    }
                }
                foreach (Edge[] rails in tangentRailsBySelectedEdge.Values)
                {
                    if (rails == null) continue;
                    for (int i = 0; i < rails.Length; i++)
                    {
                        if (ReferenceEquals(rails[i], oldRail))
                        {
                            // Array slots are overwritten in place, which may leave null entries
                            // when replacementRail is null.
                            rails[i] = replacementRail;
                            changes++;
                        }
                    }
                }
                if (finalFilletStripes != null)
                {
                    foreach (IxviToFilletStripeData stripe in finalFilletStripes.Values)
                    {
                        if (stripe == null) continue;
                        // Both support sides are checked on their own, so a stripe whose two rails
                        // are the same edge counts as two changes.
                        if (ReferenceEquals(stripe.TangentRailOnSupport1, oldRail))
                        {
                            stripe.TangentRailOnSupport1 = replacementRail;
                            changes++;
                        }
                        if (ReferenceEquals(stripe.TangentRailOnSupport2, oldRail))
                        {
                            stripe.TangentRailOnSupport2 = replacementRail;
                            changes++;
                        }
                    }
                }
                // Counts touched slots: a rail present in knownIntersections and one stripe side
                // returns 2.
                return changes;
            }

            internal bool IsRailReferenced(Edge rail)
            {
                // Checks the same five registries that ReplaceRailRegistrations rewrites, so the
                // two stay in step.
                if (rail == null) return false;
                if (knownIntersections.ContainsKey(rail)) return true;
                if (curvedJunctionRailsBySupport.Values.Any(rails => rails != null && rails.Contains(rail))) return true;
                if (unregisteredJunctionRailOwnersBySupport.Values.Any(owners => owners != null && owners.ContainsKey(rail))) return true;
                if (tangentRailsBySelectedEdge.Values.Any(rails => rails != null && rails.Any(candidate => ReferenceEquals(candidate, rail)))) return true;
                if (finalFilletStripes != null && finalFilletStripes.Values.Any(stripe => stripe != null && (ReferenceEquals(stripe.TangentRailOnSupport1, rail) || ReferenceEquals(stripe.TangentRailOnSupport2, rail))))
                    return true;
                return false;
            }

            internal bool RetireConstructionRail(Edge constructionRail, string stage)
            {
                // A null rail counts as already retired.
                if (constructionRail == null) return true;
                // A rail with no curve, or one that is neither construction nor calculation, is
                // refused and stays registered.
                if (constructionRail.Curve3D == null || !IsConstructionOrCalculationRail(constructionRail))
                {
                    trace?.Invoke("refused retirement of physical rail stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString() + " origin=" + IxviToGetRailOrigin(constructionRail.Curve3D));
                    return false;
                }
                // Recording it as retired before removing it from the pending set keeps it
                // classified as construction for later checks.
                retiredConstructionRails.Add(constructionRail);
                pendingJunctionCalculationRails.Remove(constructionRail);
                int registrations = 0;
                if (knownIntersections.Remove(constructionRail)) registrations++;
                foreach (List<Edge> rails in curvedJunctionRailsBySupport.Values)
                {
                    if (rails.Remove(constructionRail)) registrations++;
                }
                foreach (Dictionary<Edge, Face> owners in unregisteredJunctionRailOwnersBySupport.Values)
                {
                    if (owners.Remove(constructionRail)) registrations++;
                }
                // After the direct removals above, this pass mainly clears tangent rail arrays and
                // stripe rail references by nulling them.
                registrations += ReplaceRailRegistrations(constructionRail, null);
                trace?.Invoke("construction-only rail retired stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString() + " registrations=" + registrations.ToString());
                bool stillReferenced = IsRailReferenced(constructionRail);
                if (stillReferenced)
                    trace?.Invoke("construction-only rail still referenced after retirement stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString());
                // Succeeds only if no registry still references the rail after retirement.
                return !stillReferenced;
            }
        }
    }
}
