/*
 * Assembles fillet stripes against support faces and sews a closed set of faces.
 * SupportTrimScope.gqy closes a 2D boundary path with the stored rail curves and builds a
 * replacement face that takes over the source support's attributes. Most small nested classes hold
 * captured state, such as a face, an edge or an endpoint, and expose predicates that compare by
 * reference or by fixed distance. ClosedFaceSewingScope collects the edges owned by only one face
 * of its set. It tests edge pairs for coincidence in stages: endpoint matching, sampling with
 * cached points and parameters, then projection onto a boundary curve. Tolerances come from
 * pairTolerance, endpointTolerance, the assembly radius and Precision.eps.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// BRepOperation-Klasse zum Durchführen von Boolschen Operationen und ähnlichem auf BREPs
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Ersatzfläche und aktuelle Tangenten-Naht für eine zusammenhängende Schiene
        /// gegen dieselbe Supportfläche.
        /// </summary>
        private sealed partial class SupportTrimScope
        {
            /// <summary>
            /// Closes the given parameter-space path into a loop by appending the rail curves, then
            /// builds a face on a clone of the current replacement surface. Returns null for a null
            /// or empty path, a null rail clone, or a failed Border or Face construction. Both
            /// boundaryPath and the cloned rails are changed along the way.
            /// </summary>
            internal Face gqy(List<ICurve2D> boundaryPath)
            {
                if (boundaryPath == null || boundaryPath.Count == 0)
                {
                    return null;
                }
                // The path's two ends are lifted into 3D on the replacement surface, so they can
                // be measured against the chain's start and end vertices.
                GeoPoint first = currentReplacement.Surface.PointAt(boundaryPath[0].StartPoint);
                GeoPoint last = currentReplacement.Surface.PointAt(
                    boundaryPath[boundaryPath.Count - 1].EndPoint);
                // direct scores the pairing where the rails continue from the path's end at the
                // chain start and return to the path's start at the chain end. For example, if the
                // path ends on the chain start and begins on the chain end, direct is 0 while
                // swapped is the sum of two longer gaps.
                double direct = (last | chainStartVertex.Position) +
                    (first | chainEndVertex.Position);
                double swapped = (last | chainEndVertex.Position) +
                    (first | chainStartVertex.Position);
                // A tie keeps the stored order.
                bool orderedForward = direct <= swapped;
                List<ICurve2D> railCurves = new List<ICurve2D>();
                if (orderedForward)
                {
                    for (int i = 0; i < orderedRailCurves.Count; i++)
                    {
                        railCurves.Add(orderedRailCurves[i].Clone());
                    }
                }
                else
                {
                    // In reverse order the list is walked from last to first and each clone is
                    // reversed, so the chain runs from the other end with every piece pointing the
                    // new way.
                    for (int i = orderedRailCurves.Count - 1; i >= 0; i--)
                    {
                        ICurve2D reversed = orderedRailCurves[i].Clone();
                        // The null guard only protects Reverse; a null clone is still added and
                        // then rejected by the check below.
                        if (reversed != null)
                        {
                            reversed.Reverse();
                        }
                        railCurves.Add(reversed);
                    }
                }
                // A single failed clone aborts the whole face rather than leaving a gap in the
                // loop.
                if (railCurves.Any(curve => curve == null))
                {
                    return null;
                }
                // The rail ends are snapped in parameter space: the first rail starts exactly at
                // the path's end, each later rail starts where the previous one ends, and the last
                // rail ends at the path's start. This leaves the loop without gaps for
                // Border.FromOrientedList. With a single rail, both its start and its end are set.
                railCurves[0].StartPoint = boundaryPath[boundaryPath.Count - 1].EndPoint;
                for (int i = 1; i < railCurves.Count; i++)
                {
                    railCurves[i].StartPoint = railCurves[i - 1].EndPoint;
                }
                railCurves[railCurves.Count - 1].EndPoint = boundaryPath[0].StartPoint;
                // The rails are appended to the caller's list itself, so after this call
                // boundaryPath holds the closed loop.
                boundaryPath.AddRange(railCurves);
                Border exactBorder = Border.FromOrientedList(boundaryPath.ToArray());
                if (exactBorder == null)
                {
                    return null;
                }
                // The surface is cloned so the new face does not share its surface object with
                // currentReplacement.
                Face committed = Face.MakeFace(
                    currentReplacement.Surface.Clone(), new SimpleShape(exactBorder));
                if (committed == null)
                {
                    return null;
                }
                // Attributes and the outward flag are copied from sourceSupport so the committed
                // face can stand in for the support it trims.
                committed.CopyAttributes(sourceSupport);
                committed.OrientedOutward = sourceSupport.OrientedOutward;
                return committed;
            }

            internal bool gqz((Edge First, Edge Second, Edge Rail, bool Kept, Face Replacement) replacement)
            {
                // True when the rail is missing from the committed trimmed face, missing from this
                // replacement, or assembly.gmu accepts it. Only a rail present in both faces is sent on
                // to gmu.
                return !committedTrimmedReplacement.AllEdges.Contains(replacement.Rail) ||
                       !replacement.Replacement.AllEdges.Contains(replacement.Rail) ||
                       assembly.gmu(replacement.Rail);
            }
        }

        /// <summary>
        /// Captures a support face and a stripe assembly scope for the edge test in grc.
        /// </summary>
        private sealed class aah
        {
            public Face support;
            public StripeAssemblyScope grb;

            public aah()
            {
            }

            /// <summary>
            /// True only when the edge touches support by reference, as primary or secondary face,
            /// and the assembly's rawFillets holds an entry for it whose face lies on a
            /// RollingBallFilletSurface. A null face in that entry gives false, because a null
            /// surface fails the type test.
            /// </summary>
            internal bool grc(
                Edge edge)
            {
                // The face check runs first, so the dictionary lookup happens only for edges on
                // the support.
                if ((ReferenceEquals(edge.PrimaryFace, support) ||
                     ReferenceEquals(edge.SecondaryFace, support)) &&
                    grb.rawFillets.TryGetValue(
                        edge,
                        out System.Tuple<ICurve, Face> rawFillet))
                {
                    return rawFillet.Item2?.Surface is RollingBallFilletSurface;
                }

                return false;
            }
        }

        /// <summary>
        /// Captures one endpoint vertex. Both predicates use a fixed absolute limit of 1e-7 that
        /// does not scale with the model.
        /// </summary>
        private sealed class aak
        {
            public Vertex endpoint;

            public aak()
            {
            }

            /// <summary>
            /// Matches an edge that has collapsed to a point at the endpoint: its 3D curve is
            /// shorter than 1e-7 and starts within 1e-7 of the endpoint. An edge without a 3D curve
            /// gives false.
            /// </summary>
            internal bool grf(
                Edge e)
            {
                return e.Curve3D != null &&
                e.Curve3D.Length < 1e-7 &&
                (e.Curve3D.StartPoint | endpoint.Position) < 1e-7;
            }

            /// <summary>
            /// Matches an edge with either vertex within 1e-7 of the endpoint. Both vertices must
            /// be set, because their positions are read without a null check.
            /// </summary>
            internal bool grg(
                Edge e)
            {
                return System.Math.Min(
                e.Vertex1.Position | endpoint.Position,
                e.Vertex2.Position | endpoint.Position) < 1e-7;
            }
        }

        /// <summary>
        /// Captures the source face and the assembly for the scoring and cap filters below.
        /// </summary>
        private sealed class aam
        {
            public Face sourceFace;
            public StripeAssemblyScope assembly;
            public System.Func<(Face, Edge), bool> gro;

            public aam()
            {
            }

            /// <summary>
            /// Scores an item 1 when the midpoint of its curve, at parameter 0.5, lies on
            /// sourceFace within the assembly's endpointTolerance, and 0 otherwise. The point in
            /// Item1 is not read.
            /// </summary>
            internal int grp(
                System.Tuple<GeoPoint, ICurve> item)
            {
                try
                {
                    return FaceContainsPoint3D(
                        sourceFace,
                        item.Item2.PointAt(0.5),
                        assembly.endpointTolerance)
                        ? 1
                        : 0;
                }
                catch
                {
                    // A failed containment test scores the same as an inside midpoint.
                    return 1;
                }
            }

            /// <summary>
            /// Selects caps whose face is sourceFace by reference.
            /// </summary>
            internal bool grq(
                (Face, Edge) cap)
            {
                return ReferenceEquals(cap.Item1, sourceFace);
            }
        }

        private sealed class aan
        {
            public Face physicalRailReplacement;
            public Face preparedSupportReplacement;
            /// <summary>
            /// The assembly is reached through outer, so outer and its assembly must be set before
            /// grs runs.
            /// </summary>
            public aam outer;

            public aan()
            {
            }

            internal bool grs(
                Edge rail)
            {
                // The rail must belong to the physical replacement by reference, and it must pass
                // IsPhysicalJunctionRail and fail IsCalculationOnlyRail. The null check comes first, so the delegates never see a null
                // rail.
                return rail != null &&
                    physicalRailReplacement.AllEdges.Any(
                        edge => ReferenceEquals(edge, rail)) &&
                       outer.assembly.IsPhysicalJunctionRail(rail) &&
                       !outer.assembly.IsCalculationOnlyRail(rail);
            }

            /// <summary>
            /// True when the rail is not one of the prepared support replacement's edges.
            /// Membership is tested by reference, not by Equals.
            /// </summary>
            internal bool grt(
                Edge rail)
            {
                return !preparedSupportReplacement.AllEdges.Any(
                    edge => ReferenceEquals(edge, rail));
            }
        }

        /// <summary>
        /// Captures one rail edge; grv matches only that exact instance.
        /// </summary>
        private sealed class aap
        {
            public Edge calculationRail;

            public aap()
            {
            }

            internal bool grv(
                Edge edge)
            {
                return ReferenceEquals(edge, calculationRail);
            }
        }

        /// <summary>
        /// Captures the set of faces that have already been replaced; grx keeps only faces outside
        /// that set.
        /// </summary>
        private sealed class aar
        {
            public HashSet<Face> replacedRemainingFaces;

            public aar()
            {
            }

            internal bool grx(
                Face face)
            {
                return !replacedRemainingFaces.Contains(face);
            }
        }

        private sealed class aau
        {
            /// <summary>
            /// The trimmed stripe is searched for the seam edge, and the stripe face is the one
            /// that raw-fillet entries are matched against.
            /// </summary>
            public Face trimmedStripe;
            public Face stripeFace;
            public StripeAssemblyScope assembly;

            public aau()
            {
            }


            /// <summary>
            /// Sucht den sichtbaren Nahtast des getrimmten Stripes auf, der geometrisch der
            /// exakten Sweep-Rand-Curve entspricht.
            /// </summary>
            internal Edge gsc(
                ICurve exactBoundary)
            {
                // Works by scoring every edge of trimmedStripe against the exact curve and keeping
                // the lowest score. The score is the largest distance among the matched endpoints
                // and three interior samples.
                if (exactBoundary == null)
                {
                    return null;
                }
                // The acceptance limit is the larger of 20 times endpointTolerance and 1e-8 times
                // max(1, |radius|). For example, endpointTolerance 1e-6 and radius 5 give
                // max(2e-5, 5e-8) = 2e-5.
                double tolerance = System.Math.Max(
                    assembly.endpointTolerance * 20d,
                    System.Math.Max(1d, System.Math.Abs(assembly.radius)) * 1e-8);
                Edge bestCandidate = null;
                double bestDeviation = double.MaxValue;
                foreach (Edge edge in trimmedStripe.AllEdges)
                {
                    if (edge?.Curve3D == null)
                    {
                        continue;
                    }
                    try
                    {
                        ICurve candidate = edge.Curve3D;
                        // Each end pairing is scored by its worse end. Whichever pairing is
                        // smaller sets the orientation used for the interior samples.
                        double direct = System.Math.Max(
                            candidate.StartPoint | exactBoundary.StartPoint,
                            candidate.EndPoint | exactBoundary.EndPoint);
                        double reversed = System.Math.Max(
                            candidate.StartPoint | exactBoundary.EndPoint,
                            candidate.EndPoint | exactBoundary.StartPoint);
                        bool reversedOrientation = reversed < direct;
                        double deviation = System.Math.Min(direct, reversed);
                        // Interior samples at 0.25, 0.5 and 0.75 are compared with the exact curve
                        // at the same parameter, or at 1 - p when the orientation is reversed.
                        for (int i = 1; i < 4; i++)
                        {
                            double parameter = i / 4d;
                            deviation = System.Math.Max(
                                deviation,
                                candidate.PointAt(parameter) |
                                exactBoundary.PointAt(
                                    reversedOrientation ? 1d - parameter : parameter));
                        }
                        // The strict comparison means the first of several equally good edges
                        // wins.
                        if (deviation < bestDeviation)
                        {
                            bestCandidate = edge;
                            bestDeviation = deviation;
                        }
                    }
                    catch
                    {
                    }
                }
                // If even the best edge deviates beyond the limit, no edge is returned.
                return bestDeviation <= tolerance ? bestCandidate : null;
            }

            /// <summary>
            /// Selects raw-fillet entries whose face is stripeFace by reference. The
            /// null-conditional access lets an entry with a null tuple be tested without throwing.
            /// </summary>
            internal bool gsd(
                KeyValuePair<Edge, Tuple<ICurve, Face>> item)
            {
                return ReferenceEquals(item.Value?.Item2, stripeFace);
            }
        }

        /// <summary>
        /// Captures a construction rail. gsf caches the delegate built from gsi so gsh does not
        /// allocate a new one on each call.
        /// </summary>
        private sealed class aaw
        {
            public Edge constructionRail;
            public System.Func<Edge, bool> gse;
            public System.Func<Edge, bool> gsf;

            public aaw()
            {
            }

            /// <summary>
            /// Identity test against constructionRail; gsi, gsj and gsk perform the same test.
            /// </summary>
            internal bool gsg(
                Edge edge)
            {
                return ReferenceEquals(edge, constructionRail);
            }

            /// <summary>
            /// True when any edge of the face is constructionRail by reference. The delegate is
            /// created on the first call and reused afterwards.
            /// </summary>
            internal bool gsh(
                Face face)
            {
                return face.AllEdges.Any(
                    gsf ?? (gsf = new System.Func<Edge, bool>(gsi)));
            }

            internal bool gsi(
                Edge edge)
            {
                return ReferenceEquals(edge, constructionRail);
            }

            internal bool gsj(
                Edge edge)
            {
                return ReferenceEquals(edge, constructionRail);
            }

            internal bool gsk(
                Edge edge)
            {
                return ReferenceEquals(edge, constructionRail);
            }
        }

        /// <summary>
        /// Inputs for the pcurve check in gsm and the results it stores: orientation, dense
        /// residual and endpoint residual of the last candidate it resolved.
        /// </summary>
        private sealed class aay
        {
            public Edge exactEdge;
            public Face finalStripeFace;
            public ICurve exactFinalCurve;
            public bool exactFinalForward;
            public double exactFinalResidual;
            public double exactFinalEndpointResidual;
            public double exactFinalTolerance;

            public aay()
            {
            }

            internal bool gsl(
                Edge edge)
            {
                return ReferenceEquals(edge, exactEdge);
            }

            /// <summary>
            /// Accepts a 2D candidate as the pcurve of exactEdge on finalStripeFace. It first
            /// resolves the candidate's direction against exactFinalCurve, reverses it in place if
            /// it runs backward, then measures how far it strays from the exact curve and from the
            /// edge's vertices. A null or unresolvable candidate returns false and leaves the
            /// fields untouched.
            /// </summary>
            internal bool gsm(
                ICurve2D candidate)
            {
                if (candidate == null ||
                    !IxviToTryResolvePCurveForward(
                        finalStripeFace,
                        candidate,
                        exactFinalCurve,
                        out bool forward,
                        out double residual))
                {
                    return false;
                }
                if (!forward)
                {
                    // The reversal changes the caller's curve object, not a copy.
                    candidate.Reverse();
                }
                // The residual from the direction check is replaced by a dense measurement along
                // the whole curve on the face's surface.
                residual = IxviToDenseCurvePCurveResidual(
                    exactFinalCurve, candidate, finalStripeFace.Surface);
                // Endpoint residual is the worse of the two distances: candidate start to Vertex1
                // and candidate end to Vertex2, both taken on the surface.
                double endpointResidual = System.Math.Max(
                    finalStripeFace.Surface.PointAt(candidate.StartPoint) |
                    exactEdge.Vertex1.Position,
                    finalStripeFace.Surface.PointAt(candidate.EndPoint) |
                    exactEdge.Vertex2.Position);
                // Forward is stored as true because a backward candidate has already been
                // reversed. The fields are written before the tolerance test, so they also
                // describe a candidate that is then rejected.
                exactFinalForward = true;
                exactFinalResidual = residual;
                exactFinalEndpointResidual = endpointResidual;
                // A NaN or infinite residual fails here even when it is not above the tolerance.
                return double.IsFinite(residual) &&
                    double.IsFinite(endpointResidual) &&
                    residual <= exactFinalTolerance &&
                    endpointResidual <= exactFinalTolerance;
            }
        }

        /// <summary>
        /// Captures a single edge; gsn matches only that instance.
        /// </summary>
        private sealed class aaz
        {
            public Edge candidate;

            public aaz()
            {
            }

            internal bool gsn(
                Edge edge)
            {
                return ReferenceEquals(edge, candidate);
            }
        }

        /// <summary>
        /// Captures an assembled face; gsp selects curve-face tuples on that face, and a null tuple
        /// compares with a null face.
        /// </summary>
        private sealed class aba
        {
            public Face assembledFace;
            public System.Func<System.Tuple<ICurve, Face>, bool> gso;

            public aba()
            {
            }

            internal bool gsp(
                System.Tuple<ICurve, Face> item)
            {
                return ReferenceEquals(item?.Item2, assembledFace);
            }
        }

        /// <summary>
        /// Captures an assembled face; gsq tests curve-face tuples and gsr tests stripe data
        /// entries, in both cases by reference against that face.
        /// </summary>
        private sealed class abb
        {
            public Face assembledFace;

            public abb()
            {
            }

            internal bool gsq(
                System.Tuple<ICurve, Face> item)
            {
                return ReferenceEquals(item?.Item2, assembledFace);
            }

            internal bool gsr(
                System.Collections.Generic.KeyValuePair<Edge, IxviToFilletStripeData> pair)
            {
                return ReferenceEquals(pair.Value?.StripeFace, assembledFace);
            }
        }

        private sealed partial class ClosedFaceSewingScope
        {
            /// <summary>
            /// Rails that gsx writes to the trace at each stage.
            /// </summary>
            public HashSet<Edge> watchedJunctionRails;
            public Face[] faces;
            /// <summary>
            /// The same faces as a set, so gsy can test whether an edge's owner belongs to the
            /// group in constant time.
            /// </summary>
            public HashSet<Face> faceSet;
            /// <summary>
            /// Extent of each curve widened by pairTolerance, filled on demand by gsz.
            /// </summary>
            public System.Collections.Generic.Dictionary<RalveLin.GeoObject.ICurve, BoundingCube> boundarySearchBounds;
            /// <summary>
            /// Distance limit for endpoint pairing, for projection onto a boundary, and for the
            /// widened search box.
            /// </summary>
            public double pairTolerance;
            /// <summary>
            /// Memo tables keyed by the exact parameter value or the exact point, so only identical
            /// keys hit.
            /// </summary>
            public System.Collections.Generic.Dictionary<RalveLin.GeoObject.ICurve, System.Collections.Generic.Dictionary<double, GeoPoint>> preflightPoints;
            public System.Collections.Generic.Dictionary<RalveLin.GeoObject.ICurve, System.Collections.Generic.Dictionary<GeoPoint, double>> preflightParameters;
            /// <summary>
            /// Pairs of inside owner face and boundary edge that gth and gti search for partners.
            /// </summary>
            public System.Collections.Generic.List<System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Edge>> open;
            public StripeAssemblyScope assembly;
            public System.Func<int, Face> gst;
            public System.Func<int, Face> gsu;
            public System.Func<Face, int> gsv;
            public System.Func<int, System.Collections.Generic.IEnumerable<GeoPoint>> gsw;

            public ClosedFaceSewingScope()
            {
            }

            /// <summary>
            /// Writes one trace line per non-null watched rail: whether both ends share one vertex
            /// object, the vertex positions, the curve type and the curve endpoints. Does nothing
            /// when no trace is set.
            /// </summary>
            internal void gsx(
                    string stage)
            {
                if (assembly.trace == null)
                {
                    return;
                }

                foreach (Edge rail in watchedJunctionRails)
                {
                    if (rail == null)
                    {
                        continue;
                    }
                    assembly.trace(stage +
                        " rail=" + rail.GetHashCode() +
                        " vSame=" + ReferenceEquals(rail.Vertex1, rail.Vertex2) +
                        " p0=" + rail.Vertex1?.Position +
                        " p1=" + rail.Vertex2?.Position +
                        " curve=" + (rail.Curve3D?.GetType().Name ?? "null") +
                        " curve0=" + rail.Curve3D?.StartPoint +
                        " curve1=" + rail.Curve3D?.EndPoint);
                }
            }

            /// <summary>
            /// Collects the edges of the face group that have exactly one owner inside the group,
            /// paired with that owner. Edges without a 3D curve or a vertex are skipped. The
            /// visited set makes an edge shared by two faces count once.
            /// </summary>
            internal System.Collections.Generic.List<System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Edge>> gsy()
            {
                System.Collections.Generic.List<System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Edge>> result =
                    new System.Collections.Generic.List<System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Edge>>();
                HashSet<Edge> visited = new HashSet<Edge>();
                for (int faceIndex = 0; faceIndex < faces.Length; faceIndex++)
                {
                    Face face = faces[faceIndex];
                    foreach (Edge edge in face.AllEdges)
                    {
                        if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null ||
                            !visited.Add(edge))
                        {
                            continue;
                        }
                        bool primaryInside = edge.PrimaryFace != null &&
                                              faceSet.Contains(edge.PrimaryFace);
                        bool secondaryInside = edge.SecondaryFace != null &&
                                                faceSet.Contains(edge.SecondaryFace);
                        // Both owners inside means the edge is already sewn inside the group.
                        if (primaryInside && secondaryInside)
                        {
                            continue;
                        }

                        // An edge reached through a group face whose recorded owners both lie
                        // outside the group stops the whole collection. The state is traced and
                        // null is returned instead of a partial list.
                        if (!primaryInside && !secondaryInside)
                        {
                            if (assembly.trace != null)
                            {
                                assembly.trace(
                                    "known closed-face invalid boundary owner faceIndex=" + faceIndex +
                                    " face=" + (face?.Surface?.GetType().Name ?? "null") +
                                    " edge=" + edge.GetHashCode() +
                                    " curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
                                    " faceHash=" + (face?.GetHashCode().ToString() ?? "null") +
                                    " primary=" + (edge.PrimaryFace?.GetHashCode().ToString() ?? "null") +
                                    "/" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                                    " secondary=" + (edge.SecondaryFace?.GetHashCode().ToString() ?? "null") +
                                    "/" + (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                                    " pcurveOnFace=" + (edge.Curve2D(face) != null) +
                                    " pcurveOnPrimary=" +
                                    (edge.PrimaryFace != null && edge.Curve2D(edge.PrimaryFace) != null) +
                                    " pcurveOnSecondary=" +
                                    (edge.SecondaryFace != null && edge.Curve2D(edge.SecondaryFace) != null) +
                                    " primaryIndex=" + System.Array.IndexOf(faces, edge.PrimaryFace) +
                                    " secondaryIndex=" + System.Array.IndexOf(faces, edge.SecondaryFace) +
                                    " p0=" + edge.Vertex1.Position +
                                    " p1=" + edge.Vertex2.Position);
                            }
                            return null;
                        }

                        // The owner stored is the face inside the group that the edge records,
                        // which is not always the face it was reached through.
                        Face owner = primaryInside ? edge.PrimaryFace : edge.SecondaryFace;
                        result.Add(new System.Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Edge>(owner, edge));
                    }
                }

                return result;
            }


            /// <summary>
            /// Quick test that a point lies inside the curve's extent widened by pairTolerance. An
            /// invalid or empty extent lets every point pass, so the filter only rejects when a
            /// real box exists. Each curve's box is computed once and then cached.
            /// </summary>
            internal bool gsz(
                RalveLin.GeoObject.ICurve curve,
                GeoPoint point)
            {
                if (!boundarySearchBounds.TryGetValue(curve, out BoundingCube bounds))
                {
                    bounds = curve.GetExtent();
                    if (bounds.IsValid && !bounds.IsEmpty)
                    {
                        bounds.Expand(pairTolerance);
                    }
                    boundarySearchBounds.Add(curve, bounds);
                }
                return !bounds.IsValid || bounds.IsEmpty || bounds.Contains(point);
            }

            /// <summary>
            /// Memoizes PointAt per curve and parameter. An exception from PointAt leaves nothing
            /// cached and reaches the caller.
            /// </summary>
            internal GeoPoint CachedPointAt(
                RalveLin.GeoObject.ICurve curve,
                double parameter)
            {
                if (!preflightPoints.TryGetValue(curve, out System.Collections.Generic.Dictionary<double, GeoPoint> values))
                {
                    preflightPoints.Add(curve, values = new System.Collections.Generic.Dictionary<double, GeoPoint>());
                }
                if (!values.TryGetValue(parameter, out GeoPoint point))
                {
                    values.Add(parameter, point = curve.PointAt(parameter));
                }
                return point;
            }

            /// <summary>
            /// Memoizes PositionOf per curve and point, in the same way as CachedPointAt.
            /// </summary>
            internal double CachedPositionOf(
                RalveLin.GeoObject.ICurve curve,
                GeoPoint point)
            {
                if (!preflightParameters.TryGetValue(curve, out System.Collections.Generic.Dictionary<GeoPoint, double> values))
                {
                    preflightParameters.Add(curve, values = new System.Collections.Generic.Dictionary<GeoPoint, double>());
                }
                if (!values.TryGetValue(point, out double parameter))
                {
                    values.Add(point, parameter = curve.PositionOf(point));
                }
                return parameter;
            }

            /// <summary>
            /// Fast coincidence test for two edges. Their end vertices must pair within
            /// pairTolerance, either directly or crossed; 17 points are then compared using the
            /// point cache. Both edges need non-null vertices.
            /// </summary>
            internal bool gtc(
                    Edge first,
                    Edge second)
            {
                if (first?.Curve3D == null || second?.Curve3D == null)
                {
                    return false;
                }
                double direct = System.Math.Max(
                    first.Vertex1.Position | second.Vertex1.Position,
                    first.Vertex2.Position | second.Vertex2.Position);
                double reversed = System.Math.Max(
                    first.Vertex1.Position | second.Vertex2.Position,
                    first.Vertex2.Position | second.Vertex1.Position);
                // sameDirection picks how samples pair up. If first's Vertex1 lies on second's
                // Vertex2 and the reverse, then reversed is small, and parameter p on first meets
                // 1 - p on second.
                bool sameDirection = direct <= reversed;
                if (System.Math.Min(direct, reversed) > pairTolerance)
                {
                    return false;
                }
                double quickDeviation = 0d;
                try
                {
                    for (int i = 0; i <= 16; i++)
                    {
                        double parameter = i / 16d;
                        GeoPoint firstPoint = CachedPointAt(first.Curve3D, parameter);
                        GeoPoint secondPoint = CachedPointAt(second.Curve3D, sameDirection ? parameter : 1d - parameter);
                        quickDeviation = System.Math.Max(quickDeviation, firstPoint | secondPoint);
                    }
                }
                catch
                {
                    return false;
                }
                // The acceptance limit is max(2 * pairTolerance, 1000 * eps). For example,
                // pairTolerance 1e-6 gives 2e-6 unless 1000 * eps is larger.
                double quickAcceptance = System.Math.Max(pairTolerance * 2d, Precision.eps * 1000d);
                if (double.IsFinite(quickDeviation) && quickDeviation <= quickAcceptance)
                {
                    return true;
                }

                // When the quick sampling is not close enough, the edges go to TryMeasureEdgePairDeviation, which samples
                // again without the cache and then tries the projection test.
                return TryMeasureEdgePairDeviation(first, second, out double fallbackDeviation);
            }

            /// <summary>
            /// True when the candidate curve lies on the boundary curve. Each of the five probes at
            /// quarter steps must fall in the boundary's search box, project to a parameter within
            /// [-0.05, 1.05], and lie within tolerance of the clamped foot point. With preflight
            /// set, the memo caches are used. Any exception gives false.
            /// </summary>
            internal bool gtd(
                    RalveLin.GeoObject.ICurve boundaryCurve,
                    RalveLin.GeoObject.ICurve candidateCurve,
                    bool preflight = false)
            {
                if (boundaryCurve == null || candidateCurve == null)
                {
                    return false;
                }
                // This limit does not depend on pairTolerance. For example, radius 2 gives max(10
                // * eps, 2e-8).
                double tolerance = System.Math.Max(
                    Precision.eps * 10d,
                    System.Math.Abs(assembly.radius) * 1e-8);
                double[] probes = { 0d, 0.25d, 0.5d, 0.75d, 1d };
                try
                {
                    for (int i = 0; i < probes.Length; i++)
                    {
                        GeoPoint point = preflight ?
                            CachedPointAt(candidateCurve, probes[i]) :
                            candidateCurve.PointAt(probes[i]);
                        if (!gsz(boundaryCurve, point))
                        {
                            return false;
                        }
                        double parameter = preflight ?
                            CachedPositionOf(boundaryCurve, point) :
                            boundaryCurve.PositionOf(point);
                        if (!double.IsFinite(parameter) || parameter < -0.05d || parameter > 1.05d)
                        {
                            return false;
                        }
                        double clamped = System.Math.Max(0d, System.Math.Min(1d, parameter));
                        GeoPoint projected = preflight ?
                            CachedPointAt(boundaryCurve, clamped) :
                            boundaryCurve.PointAt(clamped);
                        if ((projected | point) > tolerance)
                        {
                            return false;
                        }
                    }
                    return true;
                }
                catch
                {
                    return false;
                }
            }

            /// <summary>
            /// Projects a point onto the boundary curve. PositionOf is tried first. If that fails
            /// and the curve is a SurfaceCurve, a sampled scan is followed by a golden-section
            /// search. On success the parameter lies in [0, 1] and the projection is within
            /// pairTolerance. On failure the outputs can still hold the values of the last attempt.
            /// </summary>
            internal bool TryProjectOnBoundary(
                RalveLin.GeoObject.ICurve boundaryCurve,
                GeoPoint point,
                out double parameter,
                out GeoPoint projected)
            {
                parameter = double.NaN;
                projected = GeoPoint.Origin;
                if (boundaryCurve == null)
                {
                    return false;
                }
                try
                {
                    if (!gsz(boundaryCurve, point))
                    {
                        return false;
                    }
                    parameter = boundaryCurve.PositionOf(point);
                    if (double.IsFinite(parameter))
                    {
                        double clamped = System.Math.Max(0d, System.Math.Min(1d, parameter));
                        projected = boundaryCurve.PointAt(clamped);
                        // The range allows a 0.05 overshoot before clamping, so a point slightly
                        // past an end still projects onto that end.
                        if (parameter >= -0.05d && parameter <= 1.05d &&
                            (projected | point) <= pairTolerance)
                        {
                            parameter = clamped;
                            return true;
                        }
                    }
                }
                catch
                {
                }

                // Only SurfaceCurve boundaries get the search fallback; for any other curve, a
                // failed PositionOf ends the attempt.
                if (!(boundaryCurve is SurfaceCurve))
                {
                    return false;
                }
                // A coarse scan of 33 evenly spaced points finds the closest sample as a starting
                // bracket.
                int bestIndex = 0;
                double bestDeviation = double.MaxValue;
                try
                {
                    for (int i = 0; i <= 32; i++)
                    {
                        double probe = i / 32d;
                        double value = boundaryCurve.PointAt(probe) | point;
                        if (value < bestDeviation)
                        {
                            bestDeviation = value;
                            bestIndex = i;
                        }
                    }
                    // The bracket reaches one sample step on each side of the best sample and is
                    // clamped to [0, 1]. For example, bestIndex 10 gives [9/32, 11/32], and
                    // bestIndex 0 gives [0, 1/32].
                    double intervalStart = System.Math.Max(0d, (bestIndex - 1d) / 32d);
                    double intervalEnd = System.Math.Min(1d, (bestIndex + 1d) / 32d);
                    // Each golden-section step keeps about 0.618 of the interval and reuses one of
                    // the two inner evaluations, so only one new PointAt is needed per step. After
                    // 40 steps a bracket of width 1/16 shrinks to about 3e-10.
                    const double inverseGoldenRatio = 0.6180339887498949d;
                    double left = intervalEnd - inverseGoldenRatio * (intervalEnd - intervalStart);
                    double right = intervalStart + inverseGoldenRatio * (intervalEnd - intervalStart);
                    double leftDeviation = boundaryCurve.PointAt(left) | point;
                    double rightDeviation = boundaryCurve.PointAt(right) | point;
                    for (int iteration = 0; iteration < 40; iteration++)
                    {
                        // The half whose inner point is closer survives. This assumes the distance
                        // has a single minimum inside the bracket.
                        if (leftDeviation <= rightDeviation)
                        {
                            intervalEnd = right;
                            right = left;
                            rightDeviation = leftDeviation;
                            left = intervalEnd - inverseGoldenRatio * (intervalEnd - intervalStart);
                            leftDeviation = boundaryCurve.PointAt(left) | point;
                        }
                        else
                        {
                            intervalStart = left;
                            left = right;
                            leftDeviation = rightDeviation;
                            right = intervalStart + inverseGoldenRatio * (intervalEnd - intervalStart);
                            rightDeviation = boundaryCurve.PointAt(right) | point;
                        }
                    }
                    // The midpoint of the final interval is taken as the foot point, and it is
                    // accepted only within pairTolerance.
                    parameter = (intervalStart + intervalEnd) * 0.5d;
                    projected = boundaryCurve.PointAt(parameter);
                    double projectedDeviation = projected | point;
                    return projectedDeviation <= pairTolerance;
                }
                catch
                {
                    // The outputs are reset because an exception can occur after they were partly
                    // written.
                    parameter = double.NaN;
                    projected = GeoPoint.Origin;
                    return false;
                }
            }

            /// <summary>
            /// True when the candidate edge lies on the boundary edge and either shares both of its
            /// ends or touches it inside. The limit named radius is max(100 * eps,
            /// |assembly.radius| * 1e-8). The boundary's vertices are read without a null check.
            /// </summary>
            internal bool gtf(
                    Edge boundary,
                    Edge candidate,
                    bool preflight = false)
            {
                double radius = System.Math.Max(
                    Precision.eps * 100d,
                    System.Math.Abs(assembly.radius) * 1e-8);

                // An edge never pairs with itself, and the containment test through gtd runs
                // before any vertex distances are measured.
                if (boundary == null || candidate == null || ReferenceEquals(boundary, candidate) ||
                    candidate.Vertex1 == null || candidate.Vertex2 == null ||
                    !gtd(boundary.Curve3D, candidate.Curve3D, preflight))
                {
                    return false;
                }

                // The candidate's own curve must meet its vertices at both ends, directly or
                // crossed, so that its vertex positions represent its curve.
                double directDistance = System.Math.Max(
                    candidate.Curve3D.StartPoint | candidate.Vertex1.Position,
                    candidate.Curve3D.EndPoint | candidate.Vertex2.Position);
                double reversedDistance = System.Math.Max(
                    candidate.Curve3D.StartPoint | candidate.Vertex2.Position,
                    candidate.Curve3D.EndPoint | candidate.Vertex1.Position);
                if (System.Math.Min(directDistance, reversedDistance) > radius)
                {
                    return false;
                }

                double pairDistance = System.Math.Max(
                    boundary.Vertex1.Position | candidate.Vertex1.Position,
                    boundary.Vertex2.Position | candidate.Vertex2.Position);
                double crossedPairDistance = System.Math.Max(
                    boundary.Vertex1.Position | candidate.Vertex2.Position,
                    boundary.Vertex2.Position | candidate.Vertex1.Position);
                // When both ends match the boundary's vertices in either orientation, the
                // candidate spans the same run as the boundary.
                if (System.Math.Min(pairDistance, crossedPairDistance) <= radius)
                {
                    return true;
                }

                // Otherwise one candidate vertex that projects strictly inside the boundary curve,
                // away from its ends by 1e-7 in parameter, shows that the candidate covers part of
                // the boundary.
                Vertex[] endpoints = { candidate.Vertex1, candidate.Vertex2 };
                for (int index = 0; index < endpoints.Length; index++)
                {
                    Vertex vertex = endpoints[index];
                    if (vertex == null || !TryProjectOnBoundary(boundary.Curve3D, vertex.Position, out double parameter,
                            out GeoPoint projection))
                    {
                        continue;
                    }
                    if ((projection | vertex.Position) > pairTolerance ||
                        parameter <= 1e-7 || parameter >= 0.9999999)
                    {
                        continue;
                    }
                    return true;
                }

                return false;
            }

            /// <summary>
            /// Prüft zwei Nachbar-Boundaries per 3D-Auffächerung. Die Richtung wird
            /// anhand der Endpunkte bestimmt.
            /// </summary>
            internal bool TryMeasureEdgePairDeviation(
                    Edge first,
                    Edge second,
                    out double maximumDeviation)
            {
                // Early exits leave the output at double.MaxValue.
                maximumDeviation = double.MaxValue;
                if (first?.Curve3D == null || second?.Curve3D == null)
                {
                    return false;
                }
                double direct = System.Math.Max(
                    first.Vertex1.Position | second.Vertex1.Position,
                    first.Vertex2.Position | second.Vertex2.Position);
                double reversed = System.Math.Max(
                    first.Vertex1.Position | second.Vertex2.Position,
                    first.Vertex2.Position | second.Vertex1.Position);
                bool sameDirection = direct <= reversed;
                if (System.Math.Min(direct, reversed) > pairTolerance)
                {
                    return false;
                }
                // First pass: 17 point pairs at matched parameters, the same scheme as gtc but
                // read directly from the curves.
                maximumDeviation = 0d;
                try
                {
                    for (int i = 0; i <= 16; i++)
                    {
                        double parameter = i / 16d;
                        GeoPoint firstPoint = first.Curve3D.PointAt(parameter);
                        GeoPoint secondPoint = second.Curve3D.PointAt(sameDirection ? parameter : 1d - parameter);
                        maximumDeviation = System.Math.Max(maximumDeviation, firstPoint | secondPoint);
                    }
                }
                catch
                {
                    maximumDeviation = double.MaxValue;
                    return false;
                }

                double threshold = System.Math.Max(pairTolerance * 2d, Precision.eps * 1000d);
                if (double.IsFinite(maximumDeviation) && maximumDeviation <= threshold)
                {
                    return true;
                }

                // Second pass: each curve's 17 samples are measured against the other curve with
                // SampledDistanceToCurve, in both directions. This can accept curves that trace
                // the same path at different parameter speeds, which the matched-parameter pass
                // cannot.
                CoarsePointCache coarsePoints = default;
                coarsePoints.coarsePoints = new System.Collections.Generic.Dictionary<ICurve, GeoPoint[]>();
                try
                {
                    double directedDeviation = 0d;
                    for (int i = 0; i <= 16; i++)
                    {
                        double parameter = i / 16d;
                        directedDeviation = System.Math.Max(directedDeviation,
                            SampledDistanceToCurve(second.Curve3D, first.Curve3D.PointAt(parameter), ref coarsePoints));
                        directedDeviation = System.Math.Max(directedDeviation,
                            SampledDistanceToCurve(first.Curve3D, second.Curve3D.PointAt(parameter), ref coarsePoints));
                        // The loop stops as soon as the limit is passed; the reported deviation is
                        // then the largest value found so far.
                        if (directedDeviation > threshold)
                        {
                            break;
                        }
                    }
                    maximumDeviation = directedDeviation;
                    return double.IsFinite(maximumDeviation) && maximumDeviation <= threshold;
                }
                catch
                {
                    maximumDeviation = double.MaxValue;
                    return false;
                }
            }

            /// <summary>
            /// True when the open entry at edgeIndex has a coincident partner among the other
            /// entries. Only its own index is skipped, and edgeIndex must be a valid index into
            /// open.
            /// </summary>
            internal bool gth(
                    int edgeIndex)
            {
                System.Tuple<Face, Edge> edge = open[edgeIndex];

                for (int i = 0; i < open.Count; i++)
                {
                    if (i == edgeIndex)
                    {
                        continue;
                    }

                    if (TryMeasureEdgePairDeviation(edge.Item2, open[i].Item2, out double deviation))
                    {
                        return true;
                    }
                }

                return false;
            }

            /// <summary>
            /// True when some open edge other than this instance is coincident with the given edge.
            /// A null edge gives false. Each call measures against every entry in open.
            /// </summary>
            internal bool gti(
                    Edge edge)
            {
                if (edge == null)
                {
                    return false;
                }

                for (int i = 0; i < open.Count; i++)
                {
                    Edge candidate = open[i].Item2;

                    if (ReferenceEquals(candidate, edge))
                    {
                        continue;
                    }

                    if (TryMeasureEdgePairDeviation(edge, candidate, out double deviation))
                    {
                        return true;
                    }
                }

                return false;
            }
        }
    }
}
