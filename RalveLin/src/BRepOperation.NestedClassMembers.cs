/*
 * Member bodies for nested helper classes of BRepOperation that assemble fillets and union
 * results. Most of them work on the same B-rep objects. They find a face's edge from two end
 * points, put a shared edge with its pcurves in place of a provisional one, and mark, unmark or
 * relabel rail curves (calculation, construction-only, physical, origin). They also judge
 * candidates by sampled distances, volume or surface tests. Each class keeps shared registries as
 * public fields: knownIntersections, tangentialIntersectionEdges, filletStripes, rawFillets and
 * the pending and consumed rail sets. The methods read and change these registries, and the stripe
 * rebuild state they create gets the same dictionary objects. In FilletCornerBuilder, rebuilt
 * stripes wait in the pending fields, and only commitEdgeFaceMutations writes them into
 * filletStripes. Diagnostics go to an optional trace delegate, to IxviToTraceFillet, or to
 * standard error when an environment variable is exactly "1".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    using Path = RalveLin.GeoObject.Path;

    public partial class BRepOperation : OctTree<BRepItem>
    {
        partial class CalculationRailResolver
        {
            public double endpointTolerance;

            /// <summary>
            /// Delegates to IsCalculationRail on the edge. After RegisterCalculationRailReplacement
            /// succeeds, the curve's calculation mark has been removed, so the same rail then
            /// reports false here.
            /// </summary>
            internal bool IsCalculationRailRegistered(Edge temporaryRail)
            {
                // The registry is the calculation mark on the rail's curve: a retired rail no longer carries it.
                return IsCalculationRail(temporaryRail);
            }

            /// <summary>
            /// Retires a temporary rail in favour of an official one. It returns false and changes
            /// nothing when the rail has no curve, when it is the official rail itself, or when
            /// some result face still lists it. Otherwise it unmarks the rail's curve and relabels
            /// its origin (unless the official rail uses the very same curve object), then traces
            /// and returns true. The stage string only labels trace lines.
            /// </summary>
            internal bool RegisterCalculationRailReplacement(Edge temporaryRail, Edge officialRail, IEnumerable<Face> resultFaceList, string stage)
            {
                // A null temporaryRail yields a null Curve3D through the null-conditional and is
                // refused. The reference test stops an edge from being retired as its own
                // replacement, which would strip the mark from the official rail's curve.
                if (temporaryRail?.Curve3D == null || ReferenceEquals(temporaryRail, officialRail)) return false;
                // A rail that a result face still holds cannot be retired.
                Face holder = resultFaceList?.FirstOrDefault(face => face != null && face.AllEdges.Contains(temporaryRail));
                // With a null resultFaceList the holder is null, so retirement goes ahead without
                // any ownership check. Null entries in the list are skipped by the lambda.
                if (holder != null)
                {
                    trace?.Invoke("calculation rail registration refused stage=" + stage + " helper=" + temporaryRail.GetHashCode() + " owner=" + holder.GetHashCode());
                    return false;
                }
                // The mark is removed from the curve object, not from the edge. This is what makes
                // IsCalculationRailRegistered report false for this rail from now on.
                IxviToUnmarkCalculationRail(temporaryRail.Curve3D);
                // A shared curve keeps the official rail's origin.
                if (officialRail?.Curve3D != temporaryRail.Curve3D) IxviToSetRailOrigin(temporaryRail.Curve3D, "retired-calculation-rail");
                // officialRail may be null. The rail is still retired, its origin is relabelled (a
                // null curve never equals the non-null temporary curve), and the trace prints
                // official=null.
                trace?.Invoke("calculation rail registered as retired stage=" + stage + " helper=" + temporaryRail.GetHashCode() + " official=" + (officialRail?.GetHashCode().ToString() ?? "null"));
                return true;
            }

            /// <summary>
            /// Optional diagnostic sink. Every use is null-conditional, so leaving it null silences
            /// the trace lines and has no other effect.
            /// </summary>
            public Action<string> trace;
        }

        partial class CompleteBRepUnion
        {
            public bool allowClosedSmoothLoop;

            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public bool allowMixedOpenSmoothChain;

            /// <summary>
            /// Writes one trace line for the rail: hash code, curve type, origin label, calculation
            /// family ("none" when absent) and both vertex positions ("null" for a missing vertex).
            /// It changes no state, and it does nothing without a trace delegate or a curve.
            /// </summary>
            internal void CaptureRailIfRequested(Edge junctionRail)
            {
                // The rail is described before its origin is overwritten, and only while tracing.
                if (trace == null || junctionRail?.Curve3D == null) return;
                trace("captured junction rail=" + junctionRail.GetHashCode() + " curve=" + junctionRail.Curve3D.GetType().Name
                    + " origin=" + IxviToGetRailOrigin(junctionRail.Curve3D) + " family=" + (IxviToGetCalculationRailFamily(junctionRail.Curve3D) ?? "none")
                    + " endpoints=" + (junctionRail.Vertex1?.Position.ToString() ?? "null") + "->" + (junctionRail.Vertex2?.Position.ToString() ?? "null"));
            }

            /// <summary>
            /// Puts committedEdge on owner in junctionRail's place, then detaches the rail from the
            /// audited faces p4, from its vertices and from knownIntersections. Without any change
            /// it returns false on missing inputs, on a rail identical to the committed edge, on an
            /// owner that does not list the rail, on a failed projection or on a failed
            /// replacement. After the owner has changed, true also needs the rail to hold no face
            /// at all. A face outside p4 that still holds the rail therefore makes the call return
            /// false although the replacement happened.
            /// </summary>
            internal bool CommitSelectedPhysicalEdge(Edge junctionRail, Face owner, Edge committedEdge, bool firstClosesAtEnd1, IEnumerable<Face> p4, string p5)
            {
                // All three objects need curves, the owner needs a surface, and an edge cannot
                // replace itself.
                if (junctionRail?.Curve3D == null || owner?.Surface == null || committedEdge?.Curve3D == null || ReferenceEquals(junctionRail, committedEdge)) return false;
                // The owner must actually use the rail, otherwise there is nothing to replace.
                if (!owner.AllEdges.Contains(junctionRail)) return false;
                ICurve2D ownerPCurve = null;
                // An exception from the projection is treated like a null result; both end in the
                // "projection failed" branch below.
                try
                {
                    ownerPCurve = owner.Surface.GetProjectedCurve(committedEdge.Curve3D, 0.0);
                }
                catch
                {
                }
                if (ownerPCurve == null)
                {
                    trace?.Invoke("physical edge projection failed stage=" + p5 + " helper=" + junctionRail.GetHashCode());
                    return false;
                }
                // firstClosesAtEnd1 tells whether the committed edge runs the same way as the rail; on the owner it
                // takes the rail's place in the rail's direction.
                bool forward = junctionRail.Forward(owner) == firstClosesAtEnd1;
                // Example: the rail runs forward on owner and firstClosesAtEnd1 is false, so
                // forward is false. The pcurve is then reversed and the committed edge enters
                // owner against its own curve direction.
                if (!forward) ownerPCurve.Reverse();
                // The rail is dismantled only after this replacement succeeds. On failure the rail
                // keeps all its faces, vertices and its registration.
                if (!owner.ReplaceEdgeKnownDirection(junctionRail, committedEdge, forward, true, double.PositiveInfinity, true, ownerPCurve, false))
                {
                    trace?.Invoke("physical edge commit failed stage=" + p5 + " helper=" + junctionRail.GetHashCode());
                    return false;
                }
                // The rail is deleted: it leaves every audited face, its vertices and the registry.
                if (p4 != null)
                    foreach (Face face in p4)
                        if (face != null && (ReferenceEquals(junctionRail.PrimaryFace, face) || ReferenceEquals(junctionRail.SecondaryFace, face)))
                            junctionRail.DisconnectFromFace(face);
                // Vertex disconnection does not depend on p4. Even a rail still held by a face
                // outside the audited list loses its vertices here.
                junctionRail.DisconnectFromVertices();
                // Dropping the key satisfies the registration condition that IsRemovedEdge checks;
                // a null dictionary already counts as satisfied.
                knownIntersections?.Remove(junctionRail);
                trace?.Invoke("physical edge committed stage=" + p5 + " helper=" + junctionRail.GetHashCode() + " official=" + committedEdge.GetHashCode());
                // True only when neither face slot of the rail still refers to a face, which is
                // the face part of IsRemovedEdge's test.
                return junctionRail.PrimaryFace == null && junctionRail.SecondaryFace == null;
            }

            /// <summary>
            /// Returns the same edge object after relabelling, or null when the edge lacks a curve
            /// or a vertex. Callers get no copy of the edge.
            /// </summary>
            internal Edge CommitTrimmedCalculationEdge(Edge closingEdge)
            {
                // The closing edge of the trimmed support becomes the official boundary: it gets a curve of its
                // own that carries no calculation or construction mark.
                if (closingEdge?.Curve3D == null || closingEdge.Vertex1 == null || closingEdge.Vertex2 == null) return null;
                if (IsCalculationRail(closingEdge) || IxviToIsConstructionOnlyRail(closingEdge.Curve3D))
                {
                    // Cloning first means the unmark calls below act on a fresh curve object.
                    // Other edges that still reference the old curve keep its marks.
                    closingEdge.Curve3D = closingEdge.Curve3D.Clone();
                    IxviToUnmarkCalculationRail(closingEdge.Curve3D);
                    IxviToUnmarkConstructionOnlyRail(closingEdge.Curve3D);
                }
                // The origin label is set in every accepted case. A curve that carried neither
                // mark is not cloned and is relabelled in place.
                IxviToSetRailOrigin(closingEdge.Curve3D, "physical-trimmed-terminal-boundary");
                return closingEdge;
            }

            public Dictionary<Face, List<SimpleShape>> cutsByFace;

            public Face directClosedCommonSupport;

            public Dictionary<Face, Face> directReplacementFacesByFace;

            /// <summary>
            /// Distance tolerance for the surface comparison in
            /// TryGetMixedOpenChainCurrentReplacement and for the closure test of the tangent rail
            /// in TryPrepareClosedCurvedCommonReplacement.
            /// </summary>
            public double endpointTolerance;

            /// <summary>
            /// True for anything that must not count as a live committed edge: a null or curveless
            /// edge, an edge missing a vertex, an edge with no face, or an edge whose curve still
            /// carries a calculation or construction-only mark. The checks run in this order, so
            /// the mark lookups only see complete, attached edges.
            /// </summary>
            internal bool IsDeletedOrMarkedEdge(Edge committedEdge)
            {
                if (committedEdge?.Curve3D == null || committedEdge.Vertex1 == null || committedEdge.Vertex2 == null) return true;
                if (committedEdge.PrimaryFace == null && committedEdge.SecondaryFace == null) return true;
                return IsCalculationRail(committedEdge) || IxviToIsConstructionOnlyRail(committedEdge.Curve3D);
            }

            internal bool IsRemovedEdge(Edge junctionRail)
            {
                // Removed: no face, no vertex and no registration refers to the rail any more.
                if (junctionRail == null) return true;
                // Any face reference keeps the rail alive, even when its vertices are already
                // gone.
                if (junctionRail.PrimaryFace != null || junctionRail.SecondaryFace != null) return false;
                if (junctionRail.Vertex1 != null || junctionRail.Vertex2 != null) return false;
                // A missing knownIntersections dictionary counts as no registration.
                return knownIntersections == null || !knownIntersections.ContainsKey(junctionRail);
            }

            /// <summary>
            /// Length and area threshold. ValidRail needs a rail longer than this value, and
            /// TryPrepareClosedCurvedCommonReplacement compares the area of the kept region with
            /// its square.
            /// </summary>
            public double localPrecision;

            /// <summary>
            /// Unlike trace, this writes straight to standard error and ignores the trace delegate.
            /// The environment variable must equal exactly "1"; any other value or an unset
            /// variable writes nothing.
            /// </summary>
            internal void LogStage(string p0)
            {
                // Stage lines are written only while the assembly stage trace is switched on.
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_ASSEMBLY_STAGES") == "1")
                    Console.Error.WriteLine("[Fillet assembly] " + p0);
            }

            /// <summary>
            /// Optional diagnostic sink for this class's methods; null turns their trace lines off.
            /// </summary>
            public Action<string> trace;

            internal bool TryGetMixedOpenChainCurrentReplacement(Face supportFace, out Face newestReplacement)
            {
                // Each rail trim of a support registers its trimmed replacement with the committed boundary in
                // knownIntersections; the newest of those on the support's surface is its current replacement.
                newestReplacement = null;
                if (supportFace?.Surface == null || knownIntersections == null) return false;
                // Each matching pair overwrites the earlier match, so the result is the last
                // matching pair that the enumeration of the values yields.
                foreach (Tuple<Face, Face> pair in knownIntersections.Values)
                {
                    Face candidate = pair?.Item1;
                    // Only Item1 of each registered pair is examined. The support itself and faces
                    // without a surface are skipped.
                    if (candidate?.Surface == null || candidate == supportFace) continue;
                    // Sharing the very same surface object is accepted without the geometric
                    // comparison.
                    bool sameSurface = ReferenceEquals(candidate.Surface, supportFace.Surface);
                    if (!sameSurface)
                    {
                        try
                        {
                            // Compares the two surfaces over their domains within
                            // endpointTolerance and discards the reported 2D mapping. An exception
                            // counts as "different surface".
                            sameSurface = candidate.Surface.SameGeometry(candidate.Domain, supportFace.Surface, supportFace.Domain, endpointTolerance, out ModOp2D _);
                        }
                        catch
                        {
                            sameSurface = false;
                        }
                    }
                    if (sameSurface) newestReplacement = candidate;
                }
                // The trace line is written only when a replacement was found.
                if (newestReplacement != null) trace?.Invoke("mixed open-chain support replacement reused support=" + supportFace.GetHashCode() + " replacement=" + newestReplacement.GetHashCode());
                return newestReplacement != null;
            }

            internal bool TryPrepareClosedCurvedCommonReplacement(Edge selectedEdge, Face supportFace, Edge tangentRail, out Face closedReplacement)
            {
                // A support bounded by the closed circular or elliptical selected edge alone keeps the part inside
                // the closed tangent rail: the rail becomes its outline, its holes stay.
                closedReplacement = null;
                // The selected edge's curve must be an Ellipse (circle or ellipse arc type). The
                // support needs a surface and an area (SimpleShape), since its holes are reused
                // below.
                if (!(selectedEdge?.Curve3D is Ellipse) || tangentRail?.Curve3D == null || supportFace?.Surface == null || supportFace.Area == null) return false;
                // The selected curve must be closed, and the rail's ends must meet within
                // endpointTolerance. The negated comparison also rejects a NaN distance.
                if (!selectedEdge.Curve3D.IsClosed || !((tangentRail.Curve3D.StartPoint | tangentRail.Curve3D.EndPoint) <= endpointTolerance)) return false;
                // The selected edge must be the support's only outline edge; holes are allowed and
                // are carried over.
                if (supportFace.OutlineEdges.Length != 1 || supportFace.OutlineEdges[0] != selectedEdge) return false;
                // The rail's stored pcurve on the support is cloned, so the periodic adjustment
                // below cannot alter the edge's own pcurve. Without a stored pcurve, the 3D curve
                // is projected.
                ICurve2D railPCurve = tangentRail.Curve2D(supportFace)?.Clone() ?? supportFace.Surface.GetProjectedCurve(tangentRail.Curve3D, endpointTolerance);
                if (railPCurve == null) return false;
                // Moves the pcurve into the extent of the support's area, so that on a periodic
                // surface the new outline lies in the same period as the holes.
                SurfaceHelper.AdjustPeriodic(supportFace.Surface, supportFace.Area.GetExtent(), railPCurve);
                SimpleShape inside = new SimpleShape(new Border(railPCurve), supportFace.Area.Holes);
                // The signed area is compared by magnitude, so either loop orientation passes.
                // Example: with localPrecision 1e-6, a shape whose area is at most 1e-12 is
                // rejected.
                if (Math.Abs(inside.Area) <= localPrecision * localPrecision) return false;
                // The support's surface is cloned, so the new face does not share its surface
                // object with the support.
                closedReplacement = Face.MakeFace(supportFace.Surface.Clone(), inside);
                if (closedReplacement == null) return false;
                // Attributes of the support are carried over to the replacement.
                closedReplacement.CopyAttributes(supportFace);
                trace?.Invoke("closed curved common support replacement prepared support=" + supportFace.GetHashCode());
                return true;
            }

            /// <summary>
            /// A rail is valid when it has a curve and both vertices, its length evaluates finite
            /// and above localPrecision, and IsRemovedEdge does not report it removed.
            /// </summary>
            internal bool ValidRail(Edge junctionRail)
            {
                if (junctionRail?.Curve3D == null || junctionRail.Vertex1 == null || junctionRail.Vertex2 == null) return false;
                double length;
                try
                {
                    // Evaluating the length can throw; the exception is turned into "invalid" and
                    // not propagated.
                    length = junctionRail.Curve3D.Length;
                }
                catch
                {
                    return false;
                }
                // NaN and infinite lengths fail IsFinite. Example: with localPrecision 1e-6, a
                // rail of length 1e-7 is rejected.
                return double.IsFinite(length) && length > localPrecision && !IsRemovedEdge(junctionRail);
            }

            /// <summary>
            /// Edge-to-face-pair registry. IsRemovedEdge reads key presence as registration,
            /// CommitSelectedPhysicalEdge removes the deleted rail's key, and
            /// TryGetMixedOpenChainCurrentReplacement reads Item1 of the values as candidate
            /// replacement faces.
            /// </summary>
            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;
        }

        partial class CurvedJunctionContext
        {
            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public HashSet<Face> calculationOnlyJunctionFaces;

            public Dictionary<Face, List<Edge>> curvedJunctionRailsBySupport;

            public double endpointTolerance;

            public bool exactCurvedTopologyMode;

            /// <summary>
            /// Rails recorded as consumed. IsConsumedCalculationRail looks them up, and
            /// IsPhysicalRail never reports a member as physical unless its curve bears the
            /// physical mark.
            /// </summary>
            public HashSet<Edge> consumedCalculationRailTombstones;

            /// <summary>
            /// A null rail or a missing set means "not consumed".
            /// </summary>
            internal bool IsConsumedCalculationRail(Edge rail)
            {
                return rail != null && consumedCalculationRailTombstones != null && consumedCalculationRailTombstones.Contains(rail);
            }

            /// <summary>
            /// A rail missing a vertex is degenerate without evaluating its length. With
            /// localPrecision 0, any finite positive length passes.
            /// </summary>
            internal bool IsNonDegenerateRail(Edge rail)
            {
                if (rail?.Curve3D == null || rail.Vertex1 == null || rail.Vertex2 == null) return false;
                // Evaluating the length can throw on a degenerate curve; any failure counts as degenerate.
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

            internal bool IsPhysicalRail(Edge key)
            {
                if (key?.Curve3D == null) return false;
                // A physical curved junction rail stays physical; calculation, construction-only, pending and
                // consumed rails never are.
                if (IxviToIsPhysicalCurvedJunctionRail(key.Curve3D)) return true;
                if (IsCalculationRail(key) || IxviToIsConstructionOnlyRail(key.Curve3D)) return false;
                // The physical mark is checked first, so a curve that carries both the physical
                // and the calculation mark counts as physical. An unmarked rail is physical unless
                // it is pending or consumed; a missing pending set counts as empty.
                return !(pendingJunctionCalculationRails != null && pendingJunctionCalculationRails.Contains(key)) && !IsConsumedCalculationRail(key);
            }

            public IEnumerable<Face> junctionFaces;

            /// <summary>
            /// Length threshold for IsNonDegenerateRail.
            /// </summary>
            public double localPrecision;

            /// <summary>
            /// Rails still awaiting resolution. IsPhysicalRail treats members as non-physical even
            /// when their curve carries no mark.
            /// </summary>
            public HashSet<Edge> pendingJunctionCalculationRails;

            public double radius;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;

            public Edge[] selectedEdges;

            public Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge;

            public Action<string> trace;

            public Dictionary<Face, Dictionary<Edge, Face>> unregisteredJunctionRailOwnersBySupport;

            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;

            /// <summary>
            /// Same gate and prefix as CompleteBRepUnion.LogStage: written to standard error only
            /// while IXVITO_TRACE_FILLET_ASSEMBLY_STAGES is exactly "1".
            /// </summary>
            internal void TraceStage(string stage)
            {
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_ASSEMBLY_STAGES") == "1")
                    Console.Error.WriteLine("[Fillet assembly] " + stage);
            }
        }

        partial class EdgeRoundingContext
        {
            /// <summary>
            /// The selected edges being rounded. Both joint tests look here for the neighbour that
            /// meets a given edge at a vertex.
            /// </summary>
            public Edge[] edges;

            /// <summary>
            /// Finds the first other selected edge that touches the vertex, then a face the two
            /// edges share, and compares the faces on the far side of that shared face. With more
            /// than two selected edges at the vertex, only the first one found in the array is
            /// considered.
            /// </summary>
            internal bool IsCoplanarJoint(Edge source, Vertex vertex)
            {
                // The faces flanking the two edges beside their shared face lie on one surface.
                Edge next = edges.FirstOrDefault(e => e != source && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                if (next == null || source == null) return false;
                // The first face of source that next also lists is taken as the shared face.
                Face sharedFace = source.Faces.FirstOrDefault(f => next.Faces.Contains(f));
                if (sharedFace == null) return false;
                Face first = source.OtherFace(sharedFace);
                Face second = next.OtherFace(sharedFace);
                if (first == null || second == null) return false;
                // The same face on both sides, or two faces that report SameSurface, both count as
                // coplanar.
                return first == second || first.SameSurface(second);
            }

            /// <summary>
            /// Compares the unit tangents of the two edges at their ends on the vertex: parameter 0
            /// when the vertex is the edge's Vertex1, else parameter 1.
            /// </summary>
            internal bool IsSmoothJoint(Edge source, Vertex vertex)
            {
                // The rounded edge runs on into the next selected edge at this vertex without a kink.
                Edge next = edges.FirstOrDefault(e => e != source && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                if (next?.Curve3D == null || source?.Curve3D == null) return false;
                GeoVector sourceDirection = source.Curve3D.DirectionAt(source.Vertex1 == vertex ? 0.0 : 1.0);
                GeoVector nextDirection = next.Curve3D.DirectionAt(next.Vertex1 == vertex ? 0.0 : 1.0);
                // A null tangent (a degenerate curve end) cannot be judged and counts as a kink.
                if (sourceDirection.IsNullVector() || nextDirection.IsNullVector()) return false;
                // The absolute value ignores curve directions, so tangents meeting head to head or
                // tail to tail both pass. A cosine of at least 0.9999999 allows an angle of
                // roughly 4.5e-4 radians (about 0.026 degrees).
                return Math.Abs(sourceDirection.Normalized * nextDirection.Normalized) >= 0.9999999;
            }

            /// <summary>
            /// Writes to standard error only while IXVITO_TRACE_ROUND_EDGES equals "1".
            /// TryCreateTangentialEdge reports through it.
            /// </summary>
            internal void LogRoundEdges(string p0)
            {
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                    Console.Error.WriteLine("[RoundEdges] " + p0);
            }

            public double radius;

            public Dictionary<Edge, Tuple<bool, bool>> solvedStationEndpoints;

            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;

            internal bool TryCreateSphericalFillet(ISurface contactSurface, Face cylinderFace, GeoPoint jointCenter, GeoPoint jointContact, GeoPoint startPoint, GeoPoint endPoint, ICurve spine, out Face sphericalFillet)
            {
                // The ball at the joint closes the rim with a spherical triangle: the great circle arc between
                // the rim's ends (the spine, when given) and the arcs from both ends down to the contact point.
                sphericalFillet = null;
                // The ball radius is taken from the start point; the end point and the contact
                // must lie on the same sphere. Example: ballRadius 5 gives a tolerance of
                // max(1000·Precision.eps, 5e-6).
                double ballRadius = startPoint | jointCenter;
                double tolerance = Math.Max(Precision.eps * 1000.0, ballRadius * 1e-6);
                // Rejects a vanishing radius, an end point or contact off the sphere by more than
                // the tolerance, and start and end points that nearly coincide.
                if (ballRadius <= Precision.eps || Math.Abs((endPoint | jointCenter) - ballRadius) > tolerance || Math.Abs((jointContact | jointCenter) - ballRadius) > tolerance || (startPoint | endPoint) <= tolerance) return false;
                // The cross product of the two radius vectors is the normal of the rim's plane. It
                // vanishes when start and end are diametrically opposite; then the cylinder's axis
                // is used, if the fillet face lies on a cylinder.
                GeoVector rimNormal = (startPoint - jointCenter) ^ (endPoint - jointCenter);
                if (rimNormal.IsNullVector() && cylinderFace?.Surface is CylindricalSurface cylinder) rimNormal = cylinder.ZAxis;
                // A circular spine is trimmed between the two points to give the rim exactly. Any
                // other spine, or a failed trim, leaves rim null for the fallback below.
                Ellipse rim = spine is Ellipse spineCircle && spineCircle.IsCircle ? IxviToTrimCurveBetween(spineCircle, startPoint, endPoint, tolerance) as Ellipse : null;
                // Fallback: a great circle arc on the ball in the plane given by rimNormal. It is
                // not built when no usable normal was found.
                if (rim == null && !rimNormal.IsNullVector()) rim = MakeArcOnSphere(jointCenter, startPoint, endPoint, rimNormal);
                // Each side arc uses the normal of the plane through the centre and its two end
                // points, so both side arcs are great circle arcs that pass through the contact.
                Ellipse toContact = MakeArcOnSphere(jointCenter, startPoint, jointContact, (startPoint - jointCenter) ^ (jointContact - jointCenter));
                Ellipse fromContact = MakeArcOnSphere(jointCenter, jointContact, endPoint, (jointContact - jointCenter) ^ (endPoint - jointCenter));
                // All three arcs are needed; any missing one ends the attempt before a face is
                // made.
                if (rim == null || toContact == null || fromContact == null) return false;
                sphericalFillet = MakeFilletedCornerShereFace(new[] { rim, toContact, fromContact });
                if (sphericalFillet == null) return false;
                // Tangent to the contact surface, the fillet takes its orientation from it at the contact.
                GeoVector filletNormal = sphericalFillet.Surface.GetNormal(sphericalFillet.Surface.PositionOf(jointContact));
                GeoVector contactNormal = contactSurface.GetNormal(contactSurface.PositionOf(jointContact));
                // A negative dot product means the two normals point to opposite sides at the
                // contact, so the fillet face is flipped to agree with the contact surface.
                if (filletNormal * contactNormal < 0.0) sphericalFillet.MakeInverseOrientation();
                return true;
            }

            /// <summary>
            /// p3 is the pcurve on otherFace, and p4 is the caller's tolerance, raised to at least
            /// 100·Precision.eps. On failure, message gives the reason and newEdge stays null.
            /// </summary>
            internal bool TryCreateTangentialEdge(Edge boundary, Face fillet, Face otherFace, ICurve2D p3, double p4, out Edge newEdge, out string message, bool p7, object p8)
            {
                // A new edge on the boundary's curve and vertices, already bound to the other face by its pcurve
                // there; the fillet takes it in place of the boundary afterwards.
                newEdge = null;
                message = null;
                if (boundary?.Curve3D == null || boundary.Vertex1 == null || boundary.Vertex2 == null || otherFace?.Surface == null || p3 == null)
                {
                    message = "tangential edge input incomplete";
                    return false;
                }
                ICurve curve = boundary.Curve3D.Clone();
                double tolerance = Math.Max(p4, Precision.eps * 100.0);
                // forwardGap is the larger end mismatch when the pcurve runs with the cloned
                // curve, reverseGap when it runs against it. Example: the pcurve's start lands on
                // the curve's end and vice versa, so reverseGap is near 0 while forwardGap is
                // about the curve's chord length.
                double forwardGap = Math.Max(otherFace.Surface.PointAt(p3.StartPoint) | curve.StartPoint, otherFace.Surface.PointAt(p3.EndPoint) | curve.EndPoint);
                double reverseGap = Math.Max(otherFace.Surface.PointAt(p3.StartPoint) | curve.EndPoint, otherFace.Surface.PointAt(p3.EndPoint) | curve.StartPoint);
                // Acceptance is loose: the better gap may reach 1000 tolerances. Example: p4 =
                // 1e-6 allows a gap up to 1e-3.
                if (Math.Min(forwardGap, reverseGap) > tolerance * 1000.0)
                {
                    message = "pcurve on the other face does not follow the boundary gap=" + Math.Min(forwardGap, reverseGap).ToString("G17");
                    return false;
                }
                // The new edge reuses the boundary's vertex objects but gets a cloned curve, so
                // the boundary edge itself is left unchanged.
                newEdge = new Edge(curve, boundary.Vertex1, boundary.Vertex2);
                // The new edge is attached only to otherFace, in whichever orientation matched
                // better; the fillet face is not attached here.
                newEdge.SetPrimary(otherFace, p3, forwardGap <= reverseGap);
                LogRoundEdges("tangential edge created fillet=" + (fillet?.GetHashCode().ToString() ?? "null") + " other=" + otherFace.GetHashCode());
                return true;
            }
        }

        partial class FilletAssemblyScope
        {
            /// <summary>
            /// Samples only the candidate's ends and its parameter 0.5. Returns double.MaxValue
            /// when either curve is missing; the ref scope is only read, for its selected edge.
            /// </summary>
            internal double DistanceFromSelectedEdge(Edge candidate, ref EdgeProximityScope proximityScope)
            {
                // The largest distance of the candidate's ends and middle from the selected edge.
                if (candidate?.Curve3D == null || proximityScope.selectedEdge?.Curve3D == null) return double.MaxValue;
                double proximity = 0.0;
                foreach (double parameter in new double[] { 0.0, 0.5, 1.0 })
                    proximity = Math.Max(proximity, proximityScope.selectedEdge.Curve3D.DistanceTo(candidate.Curve3D.PointAt(parameter)));
                return proximity;
            }

            /// <summary>
            /// Gives the same answer as CalculationRailResolver.IsCalculationRailRegistered, since
            /// both go through IsCalculationRail.
            /// </summary>
            internal bool IsCalculationMarkedRail(Edge rail)
            {
                // A rail whose curve carries the calculation mark.
                return IsCalculationRail(rail);
            }
        }

        partial class FilletBuilder
        {
            public Edge[] edges;

            /// <summary>
            /// Forwards to IxviToTraceFillet; TryIntersectLineRail reports its chosen extension
            /// here.
            /// </summary>
            internal void FilletTrace(string p0)
            {
                IxviToTraceFillet(p0);
            }

            public double radius;

            internal double StripeRailResidual(IxviToFilletStripeData firstStripe, Edge firstCommonRail, double exactTolerance, GeoPoint candidatePoint)
            {
                // Distance of the point from the stripe's rail, or from the stripe surface that carries the rail
                // on beyond its ends.
                double residual = firstCommonRail?.Curve3D == null ? double.MaxValue : firstCommonRail.Curve3D.DistanceTo(candidatePoint);
                // The smaller distance wins, so a point beyond the rail's end but still on the
                // stripe surface scores as on the rail. With neither a rail curve nor a stripe
                // surface, the result is double.MaxValue.
                if (firstStripe?.StripeFace?.Surface != null) residual = Math.Min(residual, firstStripe.StripeFace.Surface.GetDistance(candidatePoint));
                return residual;
            }

            internal bool TryIntersectLineRail(ICurve2D firstAnchor, IxviToFilletStripeData secondStripe, Edge secondCommonRail, GeoPoint secondCommonContact, Face commonFace, double maximumExtension, out GeoPoint2D exactCommonUv, out GeoPoint exactCommonContact, out string reason)
            {
                // The straight anchor rail, taken as an infinite line, meets the other rail's pcurve on the
                // common face; of several hits the one nearest the other rail's contact is taken.
                exactCommonUv = GeoPoint2D.Origin;
                exactCommonContact = GeoPoint.Origin;
                reason = null;
                // The second rail's pcurve on the common face is preferred; without one, its 3D
                // curve is projected. A missing rail curve or face surface leaves other null.
                ICurve2D other = secondCommonRail?.Curve3D == null || commonFace?.Surface == null ? null : secondCommonRail.Curve2D(commonFace) ?? commonFace.Surface.GetProjectedCurve(secondCommonRail.Curve3D, 0.0);
                if (firstAnchor == null || other == null)
                {
                    reason = "line rail data incomplete";
                    return false;
                }
                // Two straight pcurves are intersected directly through their end points.
                // maximumExtension is not applied in this branch, and a failed intersection is
                // reported as parallel rails.
                if (other is Line2D otherLine)
                {
                    if (!Geometry.IntersectLL(firstAnchor.StartPoint, firstAnchor.EndPoint, otherLine.StartPoint, otherLine.EndPoint, out exactCommonUv))
                    {
                        reason = "line rails are parallel";
                        return false;
                    }
                    exactCommonContact = commonFace.Surface.PointAt(exactCommonUv);
                    return true;
                }
                // Example: an anchor from (0,0) to (1,0) gives reach (100,0), so the line used
                // runs from (-100,0) to (101,0), about 201 anchor lengths.
                GeoVector2D reach = 100.0 * (firstAnchor.EndPoint - firstAnchor.StartPoint);
                Line2D infinite = new Line2D(firstAnchor.StartPoint - reach, firstAnchor.EndPoint + reach);
                double best = double.MaxValue;
                foreach (GeoPoint2DWithParameter intersection in infinite.Intersect(other))
                {
                    GeoPoint point = commonFace.Surface.PointAt(intersection.p);
                    // Candidates are scored by their 3D distance from the second rail's contact,
                    // not by distance along either rail.
                    double distance = point | secondCommonContact;
                    // A NaN maximumExtension switches the limit off.
                    if (double.IsFinite(distance) && !(distance > maximumExtension) && distance < best)
                    {
                        best = distance;
                        exactCommonUv = intersection.p;
                        exactCommonContact = point;
                    }
                }
                // best stays at MaxValue when there was no intersection or every one was rejected
                // by the extension limit.
                if (best == double.MaxValue)
                {
                    reason = "line rail does not meet the curved rail within the extension";
                    return false;
                }
                FilletTrace("rolling corner line rail intersection extension=" + best.ToString("G17"));
                return true;
            }
        }

        partial class FilletContext
        {
            /// <summary>
            /// Stripe records keyed by source edge. IxviToChooseAuxiliaryOppositeSupport reads all
            /// the values, and the stripe rebuild state is handed this same dictionary object.
            /// </summary>
            public Dictionary<Edge, IxviToFilletStripeData> filletStripes;

            internal ICurve2D GetStripeRailCurveOnSupport(Edge rail, Face support)
            {
                // The stored pcurve (a copy, it is trimmed later), else the projection of the 3D curve.
                if (rail?.Curve3D == null || support?.Surface == null) return null;
                ICurve2D stored = rail.Curve2D(support);
                if (stored != null) return stored.Clone();
                // Projection exceptions yield null. The projected pcurve is not moved into a
                // periodic range here, unlike in IxviToFilletMainRail.
                try
                {
                    return support.Surface.GetProjectedCurve(rail.Curve3D, 0.0);
                }
                catch
                {
                    return null;
                }
            }

            /// <summary>
            /// Support1 is checked first, so a stripe with the same face as both supports yields
            /// rail 1. A face that is neither support gives null.
            /// </summary>
            internal Edge GetStripeRailForSupport(IxviToFilletStripeData stripe, Face support)
            {
                if (stripe == null || support == null) return null;
                if (ReferenceEquals(stripe.Support1, support)) return stripe.TangentRailOnSupport1;
                return ReferenceEquals(stripe.Support2, support) ? stripe.TangentRailOnSupport2 : null;
            }

            internal double GetSurfacePointDistanceToEdge(Edge liveEdge, GeoPoint railPoint)
            {
                // Distance to the edge itself, not to the extension of its curve.
                if (liveEdge?.Curve3D == null) return double.MaxValue;
                double position = liveEdge.Curve3D.PositionOf(railPoint);
                if (!double.IsFinite(position)) return double.MaxValue;
                // The foot parameter is clamped to [0,1]. Example: a point beyond the end, at
                // parameter 1.3, is measured against PointAt(1.0). The end point distances guard
                // the case where the projection returned a worse foot.
                double distance = liveEdge.Curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, position))) | railPoint;
                return Math.Min(distance, Math.Min(liveEdge.Curve3D.StartPoint | railPoint, liveEdge.Curve3D.EndPoint | railPoint));
            }

            internal Edge IxviToBuildStripeSourceBoundaryEdge(Edge firstSourceEdge, IxviToFilletStripeData firstRebuiltStripe, ICurve firstRebuiltRail, ref FilletCornerScope a)
            {
                // The boundary of the rebuilt stripe face that runs along the rebuilt rail.
                if (firstRebuiltStripe?.StripeFace == null || firstRebuiltRail == null) return null;
                // Matching uses the rebuilt rail's two ends, so null means no edge of the stripe
                // face ends within 20·a.endpointTolerance of both.
                return IxviToFindEdgeBetweenContacts(firstRebuiltStripe.StripeFace, firstRebuiltRail.StartPoint, firstRebuiltRail.EndPoint, ref a);
            }

            internal object IxviToChooseAuxiliaryOppositeSupport(ICurve firstJointCurve, Face support1)
            {
                // The support the joint section reaches at its other end: of the faces the stripes and the
                // tangential seams know, the one (not support1, not a stripe) nearest that end.
                if (firstJointCurve == null || support1?.Surface == null) return null;
                // The joint curve's end farther from support1's surface is taken as the far end;
                // on a tie, the end point is used.
                GeoPoint farEnd = support1.Surface.GetDistance(firstJointCurve.StartPoint) <= support1.Surface.GetDistance(firstJointCurve.EndPoint) ? firstJointCurve.EndPoint : firstJointCurve.StartPoint;
                // Stripe faces are collected so that they can never be chosen as the opposite
                // support.
                HashSet<Face> stripeFaces = new HashSet<Face>(filletStripes.Values.Where(stripe => stripe?.StripeFace != null).Select(stripe => stripe.StripeFace));
                // Candidates are every stripe's two supports plus both faces of every registered
                // tangential seam; duplicates are removed before scoring.
                IEnumerable<Face> candidates = filletStripes.Values.Where(stripe => stripe != null).SelectMany(stripe => new[] { stripe.Support1, stripe.Support2 })
                    .Concat(tangentialIntersectionEdges.Values.SelectMany(pair => new[] { pair.Item1, pair.Item2 }));
                Face best = null;
                // The starting value is both the acceptance limit and the running best. Example:
                // radius 2 gives max(0.002, 1000·Precision.eps), so only a face within that
                // distance of the far end can be returned, and otherwise null.
                double bestDistance = Math.Max(Math.Abs(radius) * 1e-3, Precision.eps * 1000.0);
                foreach (Face candidate in candidates.Distinct())
                {
                    if (candidate?.Surface == null || candidate == support1 || stripeFaces.Contains(candidate)) continue;
                    double distance = candidate.Surface.GetDistance(farEnd);
                    // The <= lets a later candidate at exactly the current best distance replace
                    // the earlier one.
                    if (distance <= bestDistance)
                    {
                        bestDistance = distance;
                        best = candidate;
                    }
                }
                return best;
            }

            internal void IxviToCleanupStripeAfterExactSectionReplacement(IxviToFilletStripeData firstRebuiltStripe, Edge middleFirstSource, Edge middleFirstExactEdge)
            {
                // The stripe's records that named the replaced edge name the exact edge.
                if (firstRebuiltStripe == null || middleFirstSource == null || middleFirstExactEdge == null) return;
                // Section records are updated first, through the corner builder's static helper,
                // then the two rail records. Records that do not name the replaced edge are left
                // as they are.
                FilletCornerBuilder.IxviToAssignSharedSectionEdge(firstRebuiltStripe, middleFirstSource, middleFirstExactEdge);
                if (ReferenceEquals(firstRebuiltStripe.TangentRailOnSupport1, middleFirstSource)) firstRebuiltStripe.TangentRailOnSupport1 = middleFirstExactEdge;
                if (ReferenceEquals(firstRebuiltStripe.TangentRailOnSupport2, middleFirstSource)) firstRebuiltStripe.TangentRailOnSupport2 = middleFirstExactEdge;
            }

            internal string IxviToCurveBrief(ICurve2D curve)
            {
                // Trace helper: the curve's type name and FormatPCurve's text, or "null".
                return curve == null ? "null" : curve.GetType().Name + " " + FormatPCurve(curve);
            }

            internal string IxviToEdgeBrief(Edge edge)
            {
                return DescribeEdge(edge);
            }

            internal double IxviToEvaluateAuthoritativeScore(double trial, out double _, ref ExactContactScope b, ref AuthoritativeSearchScope search)
            {
                // The gap between the working rail's point at the trial parameter and the live edge's curve;
                // the live parameter of the foot point is returned beside it.
                GeoPoint railPoint = b.authoritativeWorkingRail.PointAt(trial);
                // The out parameter named _ carries the unclamped foot parameter. A non-finite one
                // makes the score double.MaxValue. A parameter outside [0,1] is clamped only for
                // the distance, so the caller can still see that the foot fell off the edge.
                _ = search.liveCurve3D.PositionOf(railPoint);
                if (!double.IsFinite(_)) return double.MaxValue;
                return railPoint | search.liveCurve3D.PointAt(Math.Max(0.0, Math.Min(1.0, _)));
            }

            internal Edge IxviToFindEdgeBetweenContacts(Face completed, GeoPoint p1, GeoPoint p2, ref FilletCornerScope a)
            {
                // The edge of the face whose ends lie on the two contacts, in either direction.
                if (completed == null) return null;
                Edge best = null;
                double bestGap = double.MaxValue;
                foreach (Edge edge in completed.AllEdges)
                {
                    if (edge?.Vertex1 == null || edge.Vertex2 == null) continue;
                    // gap is the worse end mismatch under the better of the two pairings. Example:
                    // ends 0.01 and 0.03 from p1 and p2 directly, but 5 and 5 when swapped, give
                    // gap 0.03.
                    double gap = Math.Min(Math.Max(edge.Vertex1.Position | p1, edge.Vertex2.Position | p2), Math.Max(edge.Vertex1.Position | p2, edge.Vertex2.Position | p1));
                    if (gap < bestGap)
                    {
                        bestGap = gap;
                        best = edge;
                    }
                }
                // Even the best edge is returned only within 20·a.endpointTolerance; otherwise the
                // result is null.
                return bestGap <= a.endpointTolerance * 20.0 ? best : null;
            }

            internal bool IxviToFindRailIntersectionOnFace(IxviToFilletStripeData firstStripe, Face support1, object firstSupports, object firstLiveContacts, out object firstRailOnS1)
            {
                // The live contact (where a live edge crosses the stripe's rail) that lies on the stripe's rail on
                // this support.
                firstRailOnS1 = null;
                Edge rail = GetStripeRailForSupport(firstStripe, support1);
                // The contacts arrive as an object and must be a non-empty GeoPoint array; the
                // result is handed back as an object that holds a GeoPoint.
                if (rail?.Curve3D == null || !(firstLiveContacts is GeoPoint[] contacts) || contacts.Length == 0) return false;
                // Example: radius 4 gives a surface tolerance of max(0.004, 1000·Precision.eps).
                double tolerance = Math.Max(Math.Abs(radius) * 1e-3, Precision.eps * 1000.0);
                // Of all live contacts, the one nearest the rail's curve is taken before the
                // support test.
                GeoPoint nearest = contacts.OrderBy(contact => rail.Curve3D.DistanceTo(contact)).First();
                // The rail runs on beyond its end up to the contact: on the support's surface is enough.
                if (support1.Surface.GetDistance(nearest) > tolerance) return false;
                firstRailOnS1 = nearest;
                return true;
            }

            internal bool IxviToFitStripeSectionEdgeToFace(Edge provisional, Face completed, Face owner, ICurve2D ownerPCurve, double tolerance, out Edge exact, out string failure, bool p7, ICurve authoritativeCurve)
            {
                // The exact edge runs on the authoritative curve (when asked for, else the provisional edge's
                // curve) between the provisional edge's vertices, and is bound to both faces by their pcurves.
                exact = null;
                failure = null;
                if (provisional?.Curve3D == null || provisional.Vertex1 == null || provisional.Vertex2 == null || completed?.Surface == null || owner?.Surface == null || ownerPCurve == null)
                {
                    failure = "section edge fit input incomplete";
                    return false;
                }
                // When tolerance exceeds 100·Precision.eps, a tolerance of 1e-6 gives gapTolerance
                // 2e-5.
                double gapTolerance = Math.Max(tolerance, Precision.eps * 100.0) * 20.0;
                // With p7 set and an authoritative curve given, that curve is trimmed between the
                // provisional vertices; otherwise the provisional curve is cloned.
                ICurve curve = p7 && authoritativeCurve != null
                    ? IxviToTrimCurveBetween(authoritativeCurve, provisional.Vertex1.Position, provisional.Vertex2.Position, gapTolerance)
                    : provisional.Curve3D.Clone();
                // The curve must start at Vertex1 and end at Vertex2. A curve whose ends match
                // only the other way round fails here.
                if (curve == null || Math.Max(curve.StartPoint | provisional.Vertex1.Position, curve.EndPoint | provisional.Vertex2.Position) > gapTolerance)
                {
                    failure = "section curve does not run between the provisional vertices";
                    return false;
                }
                ICurve2D completedPCurve = completed.Surface.GetProjectedCurve(curve, 0.0);
                if (completedPCurve == null)
                {
                    failure = "section projection onto the completed face failed";
                    return false;
                }
                // The projected pcurve is moved into the completed face's domain before it is
                // attached.
                SurfaceHelper.AdjustPeriodic(completed.Surface, completed.Domain, completedPCurve);
                ICurve2D onOwner = ownerPCurve.Clone();
                // The copy of the owner pcurve is turned so that it starts where the curve starts,
                // judged at its start point alone.
                if ((owner.Surface.PointAt(onOwner.StartPoint) | curve.StartPoint) > (owner.Surface.PointAt(onOwner.StartPoint) | curve.EndPoint)) onOwner.Reverse();
                // Both ends of the turned owner pcurve must then map within gapTolerance of the
                // curve's ends.
                if (Math.Max(owner.Surface.PointAt(onOwner.StartPoint) | curve.StartPoint, owner.Surface.PointAt(onOwner.EndPoint) | curve.EndPoint) > gapTolerance)
                {
                    failure = "owner pcurve does not follow the section";
                    return false;
                }
                // The completed face uses the exact edge as it used the provisional one, the owner the
                // other way round; each pcurve runs the way its face uses the edge.
                bool forwardOnCompleted = provisional.Forward(completed);
                if (!forwardOnCompleted) completedPCurve.Reverse();
                else onOwner.Reverse();
                // Only the exact edge's own links to the two faces are set here; no face's
                // boundary is changed, and the provisional edge stays where it is.
                exact = new Edge(curve, provisional.Vertex1, provisional.Vertex2);
                exact.SetPrimary(completed, completedPCurve, forwardOnCompleted);
                exact.SetSecondary(owner, onOwner, !forwardOnCompleted);
                return true;
            }

            internal void IxviToLogMoreThreeEdge(string p0)
            {
                IxviToTraceFillet(p0);
            }

            internal string IxviToPointBrief(GeoPoint point)
            {
                return FormatPoint(point);
            }

            internal bool IxviToRebuildStripeForBothSplayAdjacentExactEndpoints(Face support1, Edge firstSourceEdge, IxviToFilletStripeData firstStripe, ICurve firstJointCurve, object p4, object firstRailOnS1, Edge tangentRailOnSupport1, out IxviToFilletStripeData firstRebuiltStripe, out ICurve firstRebuiltRail, out GeoPoint firstRebuiltCenter, out string firstRebuiltFailure, object firstRailOnS12, object firstRailOnS2, object p13)
            {
                // The stripe is truncated by the round-edges engine's stripe rebuild so that its end section
                // runs through the exact contacts on both of its rails.
                firstRebuiltStripe = null;
                firstRebuiltRail = null;
                firstRebuiltCenter = GeoPoint.Origin;
                firstRebuiltFailure = null;
                // All three contact objects must be GeoPoints. firstRailOnS1 becomes the anchor,
                // and firstRailOnS12 and firstRailOnS2 become the contacts on rail 1 and rail 2.
                if (!(firstRailOnS1 is GeoPoint anchor) || !(firstRailOnS12 is GeoPoint onRail1) || !(firstRailOnS2 is GeoPoint onRail2) || firstJointCurve == null || support1?.Surface == null)
                {
                    firstRebuiltFailure = "splay rebuild contacts missing";
                    return false;
                }
                // The joint curve's end nearer support1's surface is passed as the current
                // contact; on a tie, the start point.
                GeoPoint currentContact = support1.Surface.GetDistance(firstJointCurve.StartPoint) <= support1.Surface.GetDistance(firstJointCurve.EndPoint) ? firstJointCurve.StartPoint : firstJointCurve.EndPoint;
                // The new state shares this context's dictionaries by reference, so whatever the
                // rebuild changes in them is visible here.
                FilletStripesState rebuild = new FilletStripesState { radius = radius, filletStripes = filletStripes, rawFillets = rawFillets, tangentialIntersectionEdges = tangentialIntersectionEdges };
                // p13 is passed on as a face when it is one, else as null.
                return rebuild.TryRebuildTruncatedStripe(support1, firstSourceEdge, firstStripe, firstJointCurve, currentContact, anchor, tangentRailOnSupport1,
                    out firstRebuiltStripe, out firstRebuiltRail, out firstRebuiltCenter, out firstRebuiltFailure, onRail1, onRail2, p13 as Face);
            }

            internal void IxviToRecordAuthoritativeSolution(double localTrial, double localLiveParameter, ref FilletCornerScope a, ref ExactContactScope b, ref AuthoritativeSearchScope search)
            {
                // A rail/live-edge meeting point on the live edge, on the stripe face and on the opposite support
                // is kept when it lies nearer the UV seed contact than the best one so far.
                if (!double.IsFinite(localTrial) || !double.IsFinite(localLiveParameter) || localLiveParameter < -1.0e-6 || localLiveParameter > 1.0 + 1.0e-6) return;
                GeoPoint point = b.authoritativeWorkingRail.PointAt(localTrial);
                // Each surface test is skipped when the stripe face or the opposite support has no
                // surface.
                if (b.stripe?.StripeFace?.Surface != null && b.stripe.StripeFace.Surface.GetDistance(point) > a.endpointTolerance) return;
                if (b.oppositeSupport?.Surface != null && b.oppositeSupport.Surface.GetDistance(point) > a.endpointTolerance) return;
                double score = point | search.uvCandidateContact;
                // The negated comparison also rejects a NaN score; an equal score keeps the
                // earlier solution.
                if (!(score < search.bestAuthoritativeScore)) return;
                search.bestAuthoritativeScore = score;
                search.refinedContact = point;
                search.refinedLiveParameter = localLiveParameter;
                b.bestAuthoritativeWorkingParameter = localTrial;
            }

            internal bool IxviToReplaceFaceEdge(Face stripeFace, Edge middleFirstSource, Edge middleFirstExactEdge, ref FilletCornerScope a)
            {
                // The face takes the exact edge in place of the provisional one, running the same way.
                if (stripeFace == null || middleFirstExactEdge?.Curve3D == null) return false;
                // When source and exact are the same edge, or the face no longer lists the source,
                // nothing is replaced. Success then means that the exact edge is already on the
                // face.
                if (ReferenceEquals(middleFirstSource, middleFirstExactEdge) || !stripeFace.AllEdges.Contains(middleFirstSource)) return stripeFace.AllEdges.Contains(middleFirstExactEdge);
                if (middleFirstSource.Vertex1 == null || middleFirstSource.Vertex2 == null || middleFirstExactEdge.Vertex1 == null || middleFirstExactEdge.Vertex2 == null) return false;
                double direct = (middleFirstSource.Vertex1.Position | middleFirstExactEdge.Vertex1.Position) + (middleFirstSource.Vertex2.Position | middleFirstExactEdge.Vertex2.Position);
                double swapped = (middleFirstSource.Vertex1.Position | middleFirstExactEdge.Vertex2.Position) + (middleFirstSource.Vertex2.Position | middleFirstExactEdge.Vertex1.Position);
                // direct and swapped sum the vertex distances of the two pairings. Example: the
                // exact edge's Vertex1 sits on the source's Vertex2 and vice versa, so swapped <
                // direct and the exact edge enters opposite to the source's orientation on the
                // face.
                bool forward = middleFirstSource.Forward(stripeFace) == (direct <= swapped);
                // The acceptance distance is 20·a.endpointTolerance.
                return stripeFace.ReplaceEdgeKnownDirection(middleFirstSource, middleFirstExactEdge, forward, true, a.endpointTolerance * 20.0, true, null, false);
            }

            /// <summary>
            /// Passes Precision.eps as the trim tolerance, so both contacts must lie essentially on
            /// the rail.
            /// </summary>
            internal ICurve IxviToTrimSegmentToContacts(ICurve firstRebuiltRail, GeoPoint p1, GeoPoint p2)
            {
                // The piece between the two contacts, running from p1 to p2.
                return IxviToTrimCurveBetween(firstRebuiltRail, p1, p2, Precision.eps);
            }

            public double radius;

            /// <summary>
            /// Handed unchanged to the stripe rebuild state.
            /// </summary>
            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            /// <summary>
            /// Seam registry. IxviToChooseAuxiliaryOppositeSupport offers both faces of every entry
            /// as candidate supports.
            /// </summary>
            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;
        }

        partial class FilletCornerBuilder
        {
            /// <summary>
            /// Handed to every stripe rebuild state this class creates.
            /// </summary>
            public Dictionary<Edge, Edge> collapsedTerminalBoundarySources;

            /// <summary>
            /// Second half of a two-step update. The pending fields hold rebuilt stripes until this
            /// call writes them into filletStripes and clears all four pending slots; until then,
            /// filletStripes still holds the old records.
            /// </summary>
            internal void commitEdgeFaceMutations()
            {
                // The pending rebuilt stripes replace the recorded ones of their source edges.
                if (pendingFirstRebuiltStripe != null && (pendingFirstRebuiltStripe.SourceEdge ?? pendingFirstOriginalStripe?.SourceEdge) != null)
                    filletStripes[pendingFirstRebuiltStripe.SourceEdge ?? pendingFirstOriginalStripe.SourceEdge] = pendingFirstRebuiltStripe;
                if (pendingSecondRebuiltStripe != null && (pendingSecondRebuiltStripe.SourceEdge ?? pendingSecondOriginalStripe?.SourceEdge) != null)
                    filletStripes[pendingSecondRebuiltStripe.SourceEdge ?? pendingSecondOriginalStripe.SourceEdge] = pendingSecondRebuiltStripe;
                // Computed from the pending values before they are cleared, and overwritten on
                // each call. A call with nothing pending sets it back to false.
                overlapTruncationCommitted = pendingFirstRebuiltStripe != null || pendingSecondRebuiltStripe != null;
                pendingFirstOriginalStripe = null;
                pendingSecondOriginalStripe = null;
                pendingFirstRebuiltStripe = null;
                pendingSecondRebuiltStripe = null;
            }

            /// <summary>
            /// Reference direction in parameter space. IxviToTryGetChordTangent2D turns its result
            /// to point the same way.
            /// </summary>
            public GeoVector2D commonChord;

            internal Edge EdgeFromPoints(Face shavedCornerFace, GeoPoint startPoint, GeoPoint endPoint)
            {
                // The edge of the face whose ends lie on the two points, in either direction, within 20 corner tolerances.
                if (shavedCornerFace == null) return null;
                // Corner tolerance radius·1e-5 (at least 1000·Precision.eps), times 20. Example:
                // radius 10 gives 2e-3 when 1e-4 exceeds 1000·Precision.eps.
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0) * 20.0;
                Edge best = null;
                double bestGap = double.MaxValue;
                foreach (Edge edge in shavedCornerFace.AllEdges)
                {
                    if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                    // Worse end mismatch of the better pairing, as in the contact-based edge
                    // lookup of the fillet context.
                    double gap = Math.Min(Math.Max(edge.Vertex1.Position | startPoint, edge.Vertex2.Position | endPoint), Math.Max(edge.Vertex1.Position | endPoint, edge.Vertex2.Position | startPoint));
                    if (gap < bestGap)
                    {
                        bestGap = gap;
                        best = edge;
                    }
                }
                return bestGap <= tolerance ? best : null;
            }

            /// <summary>
            /// Selected edges. IxviToPointOnCurve projects onto them, and the two source-tangent
            /// methods look for a neighbour at a vertex among them.
            /// </summary>
            public Edge[] edges;

            public Dictionary<Edge, IxviToFilletStripeData> filletStripes;

            internal static void IxviToAssignSharedSectionEdge(IxviToFilletStripeData firstExactStripe, Edge firstSharedSection, Edge exactSharedEdge)
            {
                // The stripe's section record that named the provisional section names the shared exact edge.
                if (firstExactStripe == null || firstSharedSection == null || exactSharedEdge == null) return;
                if (ReferenceEquals(firstExactStripe.SectionEdge1, firstSharedSection))
                {
                    firstExactStripe.SectionEdge1 = exactSharedEdge;
                    // The section pcurve is refreshed from the exact edge on the stripe face; when
                    // the edge has none there, the old pcurve stays. Both slots are checked, so a
                    // stripe whose two records name the same edge has both updated.
                    firstExactStripe.SectionPCurve1 = exactSharedEdge.Curve2D(firstExactStripe.StripeFace) ?? firstExactStripe.SectionPCurve1;
                }
                if (ReferenceEquals(firstExactStripe.SectionEdge2, firstSharedSection))
                {
                    firstExactStripe.SectionEdge2 = exactSharedEdge;
                    firstExactStripe.SectionPCurve2 = exactSharedEdge.Curve2D(firstExactStripe.StripeFace) ?? firstExactStripe.SectionPCurve2;
                }
            }

            internal bool IxviToAttachCurvedWallBoundary(Face mainFace, ICurve officialMainWall, GeoPoint splitSupportPole, GeoPoint wallMiterPoint, out object _, out string mainWallFailure, Face curvedWallSupport)
            {
                // The face's boundary on the official wall curve (between the two points) is replaced by an edge
                // it shares with the curved wall, which is registered as their seam.
                _ = null;
                mainWallFailure = null;
                // The main face's edge between the pole and the miter point is the boundary to
                // replace. The out parameter named _ receives the shared edge only on success.
                Edge provisional = EdgeFromPoints(mainFace, splitSupportPole, wallMiterPoint);
                if (provisional == null || officialMainWall == null)
                {
                    mainWallFailure = "wall boundary not found";
                    return false;
                }
                // A missing wall face or surface leaves wallPCurve null. The boundary helper then
                // reports incomplete input when the wall face itself is missing.
                ICurve2D wallPCurve = curvedWallSupport?.Surface?.GetProjectedCurve(officialMainWall, 0.0);
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0);
                // The shared edge comes back attached only to the curved wall. The main face gets
                // it through the replacement below.
                if (!IxviToFilletReplaceEdgeToBoundary(provisional, mainFace, curvedWallSupport, wallPCurve, tolerance, out Edge shared, out mainWallFailure, false, null)) return false;
                double direct = (provisional.Vertex1.Position | shared.Vertex1.Position) + (provisional.Vertex2.Position | shared.Vertex2.Position);
                double swapped = (provisional.Vertex1.Position | shared.Vertex2.Position) + (provisional.Vertex2.Position | shared.Vertex1.Position);
                // The direction flag comes from the same direct/swapped vertex pairing as in
                // ShareBoundaryWithWall, and the face accepts the edge within 20 corner
                // tolerances.
                if (!mainFace.ReplaceEdgeKnownDirection(provisional, shared, provisional.Forward(mainFace) == (direct <= swapped), true, tolerance * 20.0, true, null, true))
                {
                    mainWallFailure = "wall boundary replacement failed";
                    return false;
                }
                // The seam is registered with the wall first and the main face second. Unlike
                // ShareBoundaryWithWall, the curve is not marked as a physical curved junction
                // rail.
                tangentialIntersectionEdges[shared] = new Tuple<Face, Face>(curvedWallSupport, mainFace);
                _ = shared;
                return true;
            }

            internal bool IxviToAttachPlanarPerimeterWallBoundary(Face firstNeighbor, GeoPoint firstPole, GeoPoint mixedCircleCenter, ICurve2D mixedFirstWallPCurve, string p4, Face mixedPointCornerFace)
            {
                // The corner face's boundary from the pole to the circle centre is replaced by an edge it shares
                // with the planar wall (on the given pcurve), registered as their seam.
                Edge provisional = EdgeFromPoints(mixedPointCornerFace, firstPole, mixedCircleCenter);
                if (provisional == null)
                {
                    TraceFilletStructure(p4 + " wall boundary not found");
                    return false;
                }
                // p4 labels the trace lines and is also the label passed to
                // IxviToMarkPhysicalCurvedJunctionRail inside ShareBoundaryWithWall.
                return ShareBoundaryWithWall(provisional, mixedPointCornerFace, firstNeighbor, mixedFirstWallPCurve, p4, " wall boundary rejected: ");
            }

            /// <summary>
            /// Replaces <paramref name="provisional"/> on <paramref name="face"/> by an edge it shares with <paramref name="wall"/>
            /// on <paramref name="wallPCurve"/>, in the provisional edge's direction, and registers it as their physical seam.
            /// </summary>
            private bool ShareBoundaryWithWall(Edge provisional, Face face, Face wall, ICurve2D wallPCurve, string p4, string rejected)
            {
                // Same corner tolerance as elsewhere in this class: radius·1e-5, at least
                // 1000·Precision.eps. The face replacement accepts 20 times that value.
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0);
                if (!IxviToFilletReplaceEdgeToBoundary(provisional, face, wall, wallPCurve, tolerance, out Edge shared, out string failure, false, null))
                {
                    TraceFilletStructure(p4 + rejected + failure);
                    return false;
                }
                double direct = (provisional.Vertex1.Position | shared.Vertex1.Position) + (provisional.Vertex2.Position | shared.Vertex2.Position);
                double swapped = (provisional.Vertex1.Position | shared.Vertex2.Position) + (provisional.Vertex2.Position | shared.Vertex1.Position);
                // A failed replacement returns false without a trace line, unlike a rejected
                // boundary.
                if (!face.ReplaceEdgeKnownDirection(provisional, shared, provisional.Forward(face) == (direct <= swapped), true, tolerance * 20.0, true, null, true)) return false;
                // The curve is marked only after the face has accepted the shared edge.
                IxviToMarkPhysicalCurvedJunctionRail(shared.Curve3D, p4);
                tangentialIntersectionEdges[shared] = new Tuple<Face, Face>(wall, face);
                return true;
            }

            internal bool IxviToBuildFilletStripePairAtCornerAnchor(Face commonFace, Edge firstSourceEdge, IxviToFilletStripeData firstIxvitoRecord, ICurve firstSection, GeoPoint firstRaw, GeoPoint overlapPoint, Edge firstCommonRail, out IxviToFilletStripeData rebuiltFirstIxvito, out ICurve rebuiltFirstSection, out GeoPoint rebuiltFirstCenter, out string firstRebuildFailure, GeoPoint? independentFirstAnchor, GeoPoint? independentFirstWallPoint, Face mixedCurvedWallFace)
            {
                // The stripe is truncated at the corner anchor by the round-edges engine's stripe rebuild; the
                // independent anchor and wall point become the contacts on the rails of the common face and of
                // the wall.
                GeoPoint? rail1Contact = null, rail2Contact = null;
                // Both independent points and the stripe record are needed. Otherwise both
                // contacts stay null and the rebuild runs with the overlap point alone.
                if (independentFirstAnchor.HasValue && independentFirstWallPoint.HasValue && firstIxvitoRecord != null)
                {
                    // Example: when the common face is the stripe's Support1, the anchor goes to
                    // rail 1 and the wall point to rail 2; otherwise the roles swap.
                    bool commonIsFirst = ReferenceEquals(firstIxvitoRecord.Support1, commonFace);
                    rail1Contact = commonIsFirst ? independentFirstAnchor : independentFirstWallPoint;
                    rail2Contact = commonIsFirst ? independentFirstWallPoint : independentFirstAnchor;
                }
                // Unlike the state built in IxviToRebuildStripeAtExactSection, this one also
                // carries the mixed convex-concave candidate flag and the inward endpoint edge.
                FilletStripesState rebuild = new FilletStripesState
                {
                    radius = radius,
                    edges = edges,
                    filletStripes = filletStripes,
                    tangentialIntersectionEdges = tangentialIntersectionEdges,
                    rollingSetbackPoints = rollingSetbackPoints,
                    selectedVertexUseCount = selectedVertexUseCount,
                    collapsedTerminalBoundarySources = collapsedTerminalBoundarySources,
                    mixedConvexConcavePlanarPerimeterCandidate = mixedConvexConcavePlanarPerimeterCandidate,
                    mixedConvexConcaveInwardEndpointEdge = mixedConvexConcaveInwardEndpointEdge
                };
                bool rebuilt = rebuild.TryRebuildTruncatedStripe(commonFace, firstSourceEdge, firstIxvitoRecord, firstSection, firstRaw, overlapPoint, firstCommonRail,
                    out rebuiltFirstIxvito, out rebuiltFirstSection, out rebuiltFirstCenter, out firstRebuildFailure, rail1Contact, rail2Contact, mixedCurvedWallFace);
                TraceFilletStructure("corner anchor stripe rebuild source=" + (firstSourceEdge?.GetHashCode().ToString() ?? "null") + " result=" + rebuilt + " failure=" + (firstRebuildFailure ?? "none"));
                return rebuilt;
            }

            internal bool IxviToCheckCurvedWallSection(Face firstStripeFace, ICurve oriented1, GeoPoint firstPole, string p3, Face curvedWallSupport)
            {
                // The section lies on the stripe surface and reaches the curved wall at its pole.
                if (firstStripeFace?.Surface == null || oriented1 == null || curvedWallSupport?.Surface == null) return false;
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0) * 20.0;
                double stripeResidual = 0.0;
                // Nine samples at eighths of the parameter range; the largest distance from the
                // stripe surface counts.
                for (int i = 0; i <= 8; ++i) stripeResidual = Math.Max(stripeResidual, firstStripeFace.Surface.GetDistance(oriented1.PointAt(i / 8.0)));
                // The pole residual is the larger of two distances: the pole's distance from the
                // wall surface and its distance from the nearer end of the section.
                double poleResidual = Math.Max(curvedWallSupport.Surface.GetDistance(firstPole), Math.Min(oriented1.StartPoint | firstPole, oriented1.EndPoint | firstPole));
                // A NaN residual fails IsFinite, so a failed evaluation makes the section invalid
                // instead of slipping through the comparisons.
                bool valid = double.IsFinite(stripeResidual) && double.IsFinite(poleResidual) && stripeResidual <= tolerance && poleResidual <= tolerance;
                TraceFilletStructure("curved wall " + p3 + " section stripe residual=" + stripeResidual.ToString("G17") + " pole residual=" + poleResidual.ToString("G17") + " valid=" + valid);
                return valid;
            }

            internal void IxviToConstructOverlapAnchor(IxviToFilletStripeData firstIxvitoRecord, GeoPoint overlapPoint, GeoPoint firstWallPoint, out GeoPoint? independentFirstAnchor, out GeoPoint? independentFirstWallPoint)
            {
                // The stripe is anchored independently at the overlap point on the common face and at the wall
                // point; neither is set unless both points are finite and apart.
                independentFirstAnchor = null;
                independentFirstWallPoint = null;
                // Example: points 1e-3 apart set both outputs; identical points (separation 0) or
                // a NaN distance leave both null.
                double separation = overlapPoint | firstWallPoint;
                if (firstIxvitoRecord == null || !double.IsFinite(separation) || separation <= Precision.eps) return;
                independentFirstAnchor = overlapPoint;
                independentFirstWallPoint = firstWallPoint;
            }

            internal GeoVector2D IxviToCurvedWallPCurveDirection(ICurve2D curvedStartPCurve, GeoPoint2D curvedStartUv, Face curvedWallSupport)
            {
                // The pcurve's direction leaving the end that lies at the given point.
                if ((curvedStartPCurve.StartPoint | curvedStartUv) <= (curvedStartPCurve.EndPoint | curvedStartUv)) return curvedStartPCurve.StartDirection;
                return -curvedStartPCurve.EndDirection;
            }

            internal double IxviToCurveSpread(ICurve pointWall)
            {
                // How far the curve reaches from its start point (17 samples), which stays large for a curve
                // whose ends have collapsed onto each other.
                if (pointWall == null) return 0.0;
                double spread = 0.0;
                // Example: a full circle of radius r has equal start and end points, but its
                // spread is 2r, reached at parameter 0.5.
                for (int i = 1; i <= 16; ++i) spread = Math.Max(spread, pointWall.PointAt(i / 16.0) | pointWall.StartPoint);
                return spread;
            }

            internal bool IxviToFaceUsesConstructionBoundary(Face mainFace, out ICurve mainConstruction)
            {
                // Takes the first construction-only-marked curve in AllEdges order. A null face
                // gives null and false.
                mainConstruction = mainFace?.AllEdges.Select(edge => edge?.Curve3D).FirstOrDefault(curve => curve != null && IxviToIsConstructionOnlyRail(curve));
                return mainConstruction != null;
            }

            internal ICurve2D IxviToFilletMainRail(Edge firstCommonRail, Face commonFace)
            {
                // The rail's pcurve on the common face (a copy), else the projection of its 3D curve.
                if (firstCommonRail?.Curve3D == null || commonFace?.Surface == null) return null;
                ICurve2D stored = firstCommonRail.Curve2D(commonFace);
                if (stored != null) return stored.Clone();
                ICurve2D projected = commonFace.Surface.GetProjectedCurve(firstCommonRail.Curve3D, 0.0);
                // Only a projected pcurve is moved into the face's periodic domain; a stored
                // pcurve is returned as stored, copied.
                if (projected != null) SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonFace.Domain, projected);
                return projected;
            }

            internal bool IxviToFilletReplaceEdgeToBoundary(Edge provisionalCommonEdge, Face collapsedWallFace, Face commonFace, ICurve2D commonPCurve, double cornerTolerance, out Edge sharedCommonEdge, out string collapsedCommonFailure, bool p7, object p8)
            {
                // The provisional boundary of the corner face becomes an edge it shares with the neighbouring
                // face: same curve and vertices, with a pcurve on the neighbour that runs the other way round.
                sharedCommonEdge = null;
                collapsedCommonFailure = null;
                if (provisionalCommonEdge?.Curve3D == null || provisionalCommonEdge.Vertex1 == null || provisionalCommonEdge.Vertex2 == null || collapsedWallFace == null || commonFace?.Surface == null)
                {
                    collapsedCommonFailure = "boundary input incomplete";
                    return false;
                }
                // The shared edge gets a clone of the provisional curve and the same vertex
                // objects.
                ICurve curve = provisionalCommonEdge.Curve3D.Clone();
                // Five samples at quarters of the curve must lie within 20 corner tolerances of
                // the neighbour's surface.
                for (int i = 0; i <= 4; ++i)
                {
                    if (commonFace.Surface.GetDistance(curve.PointAt(i / 4.0)) > cornerTolerance * 20.0)
                    {
                        collapsedCommonFailure = "boundary does not lie on the neighbouring face";
                        return false;
                    }
                }
                ICurve2D onCommon = commonFace.Surface.GetProjectedCurve(curve, 0.0);
                if (onCommon == null)
                {
                    collapsedCommonFailure = "boundary projection onto the neighbouring face failed";
                    return false;
                }
                // The periodic range is the given pcurve's extent when there is one, else the
                // neighbour's domain, so the new pcurve lands in the period the caller works in.
                SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonPCurve != null ? commonPCurve.GetExtent() : commonFace.Domain, onCommon);
                // The neighbour uses the edge opposite to the corner face's use of the provisional
                // edge, as two faces sharing one edge do.
                bool forwardOnCommon = !provisionalCommonEdge.Forward(collapsedWallFace);
                if (!forwardOnCommon) onCommon.Reverse();
                sharedCommonEdge = new Edge(curve, provisionalCommonEdge.Vertex1, provisionalCommonEdge.Vertex2);
                // Only the neighbour is attached here. The corner face gets the edge when the
                // caller replaces the provisional boundary with it.
                sharedCommonEdge.SetPrimary(commonFace, onCommon, forwardOnCommon);
                return true;
            }

            internal Edge IxviToFindCollapsedWallEdge(GeoPoint firstRaw, GeoPoint secondRaw, object p2, Face collapsedWallFace)
            {
                // All these finder helpers reduce to EdgeFromPoints on the named face, with its
                // 20-corner-tolerance acceptance.
                return EdgeFromPoints(collapsedWallFace, firstRaw, secondRaw);
            }

            internal Edge IxviToFindEdgeBetween(Face mixedMiterFace, GeoPoint firstRaw, GeoPoint secondRaw)
            {
                return EdgeFromPoints(mixedMiterFace, firstRaw, secondRaw);
            }

            internal Edge IxviToFindMiterEdge(Face mainFace, GeoPoint sectionMiterPoint, GeoPoint wallMiterPoint)
            {
                return EdgeFromPoints(mainFace, sectionMiterPoint, wallMiterPoint);
            }

            internal Edge IxviToFindRecordedStripeSection(IxviToFilletStripeData pendingFirstRebuiltStripe, Face stripeFace, ICurve firstDirectSection, out bool _, out double firstRecordedResidual, out ICurve2D _2)
            {
                // The boundary of the stripe face (its recorded sections first) that runs along the section:
                // the largest distance of nine of its points from the section, with its direction against it.
                _ = false;
                firstRecordedResidual = double.MaxValue;
                _2 = null;
                if (stripeFace == null || firstDirectSection == null) return null;
                Edge best = null;
                // The stripe's recorded sections come first, so on an equal residual a recorded
                // section beats another boundary edge. Distinct drops the repeat when they also
                // appear in AllEdges.
                IEnumerable<Edge> candidates = new[] { pendingFirstRebuiltStripe?.SectionEdge1, pendingFirstRebuiltStripe?.SectionEdge2 }.Concat(stripeFace.AllEdges);
                foreach (Edge candidate in candidates.Where(edge => edge?.Curve3D != null).Distinct())
                {
                    double residual = 0.0;
                    for (int i = 0; i <= 8; ++i) residual = Math.Max(residual, firstDirectSection.DistanceTo(candidate.Curve3D.PointAt(i / 8.0)));
                    // reversed when the candidate's start lies nearer the section's end than its
                    // start.
                    bool reversed = (candidate.Curve3D.StartPoint | firstDirectSection.EndPoint) < (candidate.Curve3D.StartPoint | firstDirectSection.StartPoint);
                    // The end mismatch of the chosen pairing is folded into the residual. An edge
                    // lying along the section but shorter than it still scores its end gap.
                    residual = Math.Max(residual, reversed ? Math.Max(candidate.Curve3D.StartPoint | firstDirectSection.EndPoint, candidate.Curve3D.EndPoint | firstDirectSection.StartPoint)
                        : Math.Max(candidate.Curve3D.StartPoint | firstDirectSection.StartPoint, candidate.Curve3D.EndPoint | firstDirectSection.EndPoint));
                    if (double.IsFinite(residual) && residual < firstRecordedResidual)
                    {
                        firstRecordedResidual = residual;
                        best = candidate;
                        _ = reversed;
                    }
                }
                // The pcurve out parameter is the winner's pcurve on the stripe face, or null when
                // there is no winner.
                _2 = best?.Curve2D(stripeFace);
                return best;
            }

            internal Edge IxviToFindStripeSectionByArcLength(Face firstStripeFace, ICurve pointLeft, out bool firstLensReversed, out double firstArcResidual)
            {
                // The boundary of the stripe face that matches the curve station by station at equal fractions
                // of their arc lengths (nine stations), in whichever direction fits better.
                firstLensReversed = false;
                firstArcResidual = double.MaxValue;
                if (firstStripeFace == null || pointLeft == null) return null;
                double curveLength = pointLeft.Length;
                Edge best = null;
                foreach (Edge candidate in firstStripeFace.AllEdges)
                {
                    if (candidate?.Curve3D == null) continue;
                    // Both lengths are measured once, so the stations are equal fractions of each
                    // curve's arc length and not equal parameter steps.
                    double candidateLength = candidate.Curve3D.Length;
                    for (int direction = 0; direction < 2; ++direction)
                    {
                        double residual = 0.0;
                        for (int i = 0; i <= 8; ++i)
                        {
                            // Direction 1 walks the candidate backwards. Example, i = 2: the curve
                            // at 25% of its length is compared with the candidate at 75%.
                            double fraction = direction == 0 ? i / 8.0 : 1.0 - i / 8.0;
                            residual = Math.Max(residual, candidate.Curve3D.PointAt(candidate.Curve3D.PositionAtLength(fraction * candidateLength)) | pointLeft.PointAt(pointLeft.PositionAtLength(i / 8.0 * curveLength)));
                        }
                        // Best over both directions of all edges; the strict comparison keeps the
                        // first of equal scores.
                        if (double.IsFinite(residual) && residual < firstArcResidual)
                        {
                            firstArcResidual = residual;
                            firstLensReversed = direction == 1;
                            best = candidate;
                        }
                    }
                }
                return best;
            }

            internal Edge IxviToFindTransitionEdge(GeoPoint firstRaw, GeoPoint secondRaw, Face curvedTransitionFace)
            {
                return EdgeFromPoints(curvedTransitionFace, firstRaw, secondRaw);
            }

            internal GeoPoint2D IxviToFindWallJointUv(Face firstNeighbor, GeoPoint wallJointPoint)
            {
                // Parameters of the wall point on the neighbour's surface, moved into the face's
                // domain on a periodic surface.
                GeoPoint2D uv = firstNeighbor.Surface.PositionOf(wallJointPoint);
                SurfaceHelper.AdjustPeriodic(firstNeighbor.Surface, firstNeighbor.Domain, ref uv);
                return uv;
            }

            internal GeoVector2D IxviToNormalizeCurvedWallDirection(GeoPoint2D curvedStartUv, GeoVector2D curvedStartDirection, Face curvedWallSupport)
            {
                // Scaled so that the 3D direction it stands for on the surface has unit length.
                GeoVector spatial = curvedStartDirection.x * curvedWallSupport.Surface.UDirection(curvedStartUv) + curvedStartDirection.y * curvedWallSupport.Surface.VDirection(curvedStartUv);
                double length = spatial.Length;
                // A vanishing or NaN spatial length returns the vector unchanged.
                if (!(length > Precision.eps)) return curvedStartDirection;
                return new GeoVector2D(curvedStartDirection.x / length, curvedStartDirection.y / length);
            }

            internal double IxviToParameterAtLength(ICurve wallRail, double splitLength)
            {
                // NaN for a missing rail; otherwise the curve's parameter at that arc length.
                return wallRail == null ? double.NaN : wallRail.PositionAtLength(splitLength);
            }

            internal GeoPoint IxviToPointAtArcLength(ICurve pointLeft, IEnumerable<GeoPoint> leftStations, IEnumerable<double> leftLengths, double probeParameter)
            {
                // The point at the fraction probeParameter of the arc length, interpolated between the stations
                // (taken at equal parameter steps) that bracket that length.
                double[] lengths = leftLengths.ToArray();
                // leftLengths are read as cumulative arc lengths at equal parameter steps, with
                // the last entry the total length.
                int steps = lengths.Length - 1;
                double target = probeParameter * lengths[steps];
                int i = 0;
                while (i < steps - 1 && lengths[i + 1] < target) ++i;
                double segment = lengths[i + 1] - lengths[i];
                // The fraction is clamped to [0,1], so a target past the last station maps to the
                // curve's end, and a zero-length segment to its first station.
                double fraction = segment > 0.0 ? Math.Max(0.0, Math.Min(1.0, (target - lengths[i]) / segment)) : 0.0;
                return pointLeft.PointAt((i + fraction) / steps);
            }

            internal GeoPoint IxviToPointOnCurve(GeoPoint mixedInwardPole)
            {
                // The foot of the pole on the nearest selected edge's curve (on its extension past the joint as
                // well): pole minus foot is the section's normal, one radius long.
                GeoPoint foot = mixedInwardPole;
                double best = double.MaxValue;
                foreach (Edge edge in edges)
                {
                    if (edge?.Curve3D == null) continue;
                    double position = edge.Curve3D.PositionOf(mixedInwardPole);
                    // Edges whose projection parameter is not finite are skipped. With no usable
                    // edge, the pole itself is returned.
                    if (!double.IsFinite(position)) continue;
                    GeoPoint candidate = edge.Curve3D.PointAt(position);
                    if ((candidate | mixedInwardPole) < best)
                    {
                        best = candidate | mixedInwardPole;
                        foot = candidate;
                    }
                }
                return foot;
            }

            internal bool IxviToPrepareSameParameterLensRail(Edge firstLensSection, Face firstStripeFace, bool firstLensReversed, out ICurve firstArcRail, out ICurve2D firstLensPCurve)
            {
                // The section's pcurve on the stripe, turned to run along the lens, and the 3D rail made from it,
                // so that rail and pcurve share one parameterisation.
                firstArcRail = null;
                firstLensPCurve = firstLensSection?.Curve2D(firstStripeFace)?.Clone();
                if (firstLensPCurve == null) return false;
                // the stored pcurve runs the way the stripe face uses the edge
                if (firstLensSection.Forward(firstStripeFace) == firstLensReversed) firstLensPCurve.Reverse();
                // Making the 3D rail from the pcurve on the stripe surface ties the two to one
                // parameterisation.
                firstArcRail = firstStripeFace.Surface.Make3dCurve(firstLensPCurve);
                return firstArcRail != null;
            }

            internal bool IxviToRebindFilletStripeSectionForCornerPcurve(Face mixedPointStripeFace, IxviToFilletStripeData mixedPointStripe, ICurve mixedSectionEllipse, GeoPoint mixedCommonHint, GeoPoint mixedInwardPole, Face mixedPointCornerFace)
            {
                // The corner face, bounded by the section ellipse, takes the stripe's end section edge there, so
                // stripe and corner share it.
                if (mixedSectionEllipse == null || mixedPointCornerFace == null) return false;
                // The section edge is sought among the stripe's recorded sections and the stripe
                // face's boundary. It must match the ellipse within 20 corner tolerances.
                Edge section = IxviToFindRecordedStripeSection(mixedPointStripe, mixedPointStripeFace, mixedSectionEllipse, out bool reversed, out double residual, out ICurve2D _);
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0) * 20.0;
                if (section == null || residual > tolerance)
                {
                    TraceFilletStructure("corner section rebind rejected residual=" + residual.ToString("G17") + " common=" + mixedCommonHint.ToString() + " pole=" + mixedInwardPole.ToString());
                    return false;
                }
                // The corner face plays the lens here: its own boundary along the ellipse is
                // swapped for the stripe's section edge, which must not already have two faces.
                bool shared = IxviToShareLensSection(mixedSectionEllipse, section, reversed, null, mixedPointStripeFace, mixedPointStripe, out string failure, mixedPointCornerFace, false);
                if (!shared) TraceFilletStructure("corner section rebind rejected: " + failure);
                return shared;
            }

            internal bool IxviToRebuildRollingStripeAtSection(IxviToFilletStripeData firstExactStripe, ICurve exactSection, out IxviToFilletStripeData firstExactStripe2, out string rollingFailure, double directSectionTolerance)
            {
                // The rolling-ball stripe is rebuilt as a Coons patch between its two rails, its far section and
                // the exact section, so that its end boundary is exactly that section.
                firstExactStripe2 = null;
                rollingFailure = null;
                ICurve rail1 = firstExactStripe?.TangentRailOnSupport1?.Curve3D, rail2 = firstExactStripe?.TangentRailOnSupport2?.Curve3D;
                if (firstExactStripe?.StripeFace == null || exactSection == null || rail1 == null || rail2 == null || firstExactStripe.SectionEdge1?.Curve3D == null || firstExactStripe.SectionEdge2?.Curve3D == null)
                {
                    rollingFailure = "rolling stripe data incomplete";
                    return false;
                }
                // the recorded section nearer the exact one is replaced, the other one stays
                double Gap(ICurve section) => Math.Min((section.StartPoint | exactSection.StartPoint) + (section.EndPoint | exactSection.EndPoint), (section.StartPoint | exactSection.EndPoint) + (section.EndPoint | exactSection.StartPoint));
                // Gap scores a section by its summed end distances to the exact section under the
                // better pairing. The recorded section with the smaller gap is dropped, and the
                // other one, cloned, becomes the far boundary; on a tie, SectionEdge2 is kept as
                // far.
                ICurve far = (Gap(firstExactStripe.SectionEdge1.Curve3D) <= Gap(firstExactStripe.SectionEdge2.Curve3D) ? firstExactStripe.SectionEdge2.Curve3D : firstExactStripe.SectionEdge1.Curve3D).Clone();
                ICurve exact = exactSection.Clone();
                // bottom and top run from rail 1 to rail 2, the rails from the far section to the exact one
                if (rail1.DistanceTo(far.StartPoint) > rail1.DistanceTo(far.EndPoint)) far.Reverse();
                if (rail1.DistanceTo(exact.StartPoint) > rail1.DistanceTo(exact.EndPoint)) exact.Reverse();
                // Each rail is trimmed to the stretch between the far section and the exact one; a
                // failed trim ends the rebuild.
                ICurve left = IxviToTrimCurveBetween(rail1, far.StartPoint, exact.StartPoint, directSectionTolerance);
                ICurve right = IxviToTrimCurveBetween(rail2, far.EndPoint, exact.EndPoint, directSectionTolerance);
                if (left == null || right == null)
                {
                    rollingFailure = "rails cannot be trimmed to the exact section";
                    return false;
                }
                // Largest mismatch at the four corners of the patch.
                double cornerGap = Math.Max(Math.Max(left.StartPoint | far.StartPoint, left.EndPoint | exact.StartPoint), Math.Max(right.StartPoint | far.EndPoint, right.EndPoint | exact.EndPoint));
                // The negated test also rejects a NaN gap.
                if (!(cornerGap <= directSectionTolerance))
                {
                    rollingFailure = "Coons corners do not meet gap=" + cornerGap.ToString("G17");
                    return false;
                }
                // Boundary curves in the order far, right, exact, left, over the full unit
                // parameter square of the Coons surface.
                Face rebuilt = Face.MakeFace(new CoonsBoundarySurface(far, right, exact, left), new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
                if (rebuilt == null)
                {
                    rollingFailure = "Coons stripe face construction failed";
                    return false;
                }
                rebuilt.CopyAttributes(firstExactStripe.StripeFace);
                // the rebuilt face keeps the orientation of the stripe it replaces
                GeoPoint middle = rebuilt.Surface.PointAt(new GeoPoint2D(0.5, 0.5));
                if (rebuilt.Surface.GetNormal(new GeoPoint2D(0.5, 0.5)) * firstExactStripe.StripeFace.Surface.GetNormal(firstExactStripe.StripeFace.Surface.PositionOf(middle)) < 0.0) rebuilt.MakeInverseOrientation();
                // Picks the rebuilt face's edge whose ends best match the two points in either
                // direction, by summed distance. It returns some edge whenever the face has edges,
                // however far that edge is.
                Edge Boundary(GeoPoint from, GeoPoint to) => rebuilt.AllEdges.OrderBy(edge => Math.Min((edge.Vertex1.Position | from) + (edge.Vertex2.Position | to), (edge.Vertex1.Position | to) + (edge.Vertex2.Position | from))).FirstOrDefault();
                // Identity fields are copied from the old record. The rails and sections are taken
                // from the new face's edges, with SectionEdge2 at the exact section.
                firstExactStripe2 = new IxviToFilletStripeData
                {
                    AxisCurve = firstExactStripe.AxisCurve,
                    SourceAxisStart = firstExactStripe.SourceAxisStart,
                    SourceAxisEnd = firstExactStripe.SourceAxisEnd,
                    SourceAxisStartParameter = firstExactStripe.SourceAxisStartParameter,
                    SourceAxisEndParameter = firstExactStripe.SourceAxisEndParameter,
                    SourceEdge = firstExactStripe.SourceEdge,
                    Support1 = firstExactStripe.Support1,
                    Support2 = firstExactStripe.Support2,
                    StripeFace = rebuilt,
                    TangentRailOnSupport1 = Boundary(far.StartPoint, exact.StartPoint),
                    TangentRailOnSupport2 = Boundary(far.EndPoint, exact.EndPoint),
                    SectionEdge1 = Boundary(far.StartPoint, far.EndPoint),
                    SectionEdge2 = Boundary(exact.StartPoint, exact.EndPoint)
                };
                // Section pcurves come from the chosen edges on the rebuilt face, and stay null
                // where an edge has none.
                firstExactStripe2.SectionPCurve1 = firstExactStripe2.SectionEdge1?.Curve2D(rebuilt);
                firstExactStripe2.SectionPCurve2 = firstExactStripe2.SectionEdge2?.Curve2D(rebuilt);
                TraceFilletStructure("rolling stripe rebuilt as Coons patch at exact section gap=" + cornerGap.ToString("G17"));
                return true;
            }

            internal bool IxviToRebuildStripeAtExactSection(Edge firstSourceEdge, IxviToFilletStripeData pendingFirstRebuiltStripe, Edge firstRecordedSection, out IxviToFilletStripeData firstExactStripe, out ICurve firstExactSection, out string firstExactFailure, GeoPoint exactCommonPoint, GeoPoint exactPolePoint)
            {
                // The stripe is truncated by the round-edges engine's stripe rebuild at the exact section: its
                // ends, the common point and the pole, become the contacts on the rails of the two supports.
                firstExactStripe = null;
                firstExactSection = null;
                firstExactFailure = null;
                if (pendingFirstRebuiltStripe?.Support1?.Surface == null || pendingFirstRebuiltStripe.Support2?.Surface == null || firstRecordedSection?.Curve3D == null)
                {
                    firstExactFailure = "stripe or recorded section incomplete";
                    return false;
                }
                // The support nearer the exact common point is the common face, on a tie Support1;
                // its rail anchors the truncation.
                bool commonIsFirst = pendingFirstRebuiltStripe.Support1.Surface.GetDistance(exactCommonPoint) <= pendingFirstRebuiltStripe.Support2.Surface.GetDistance(exactCommonPoint);
                Face commonFace = commonIsFirst ? pendingFirstRebuiltStripe.Support1 : pendingFirstRebuiltStripe.Support2;
                Edge anchorRail = commonIsFirst ? pendingFirstRebuiltStripe.TangentRailOnSupport1 : pendingFirstRebuiltStripe.TangentRailOnSupport2;
                ICurve recorded = firstRecordedSection.Curve3D;
                // The recorded section's end nearer the common face is the current contact.
                GeoPoint currentContact = commonFace.Surface.GetDistance(recorded.StartPoint) <= commonFace.Surface.GetDistance(recorded.EndPoint) ? recorded.StartPoint : recorded.EndPoint;
                FilletStripesState rebuild = new FilletStripesState
                {
                    radius = radius,
                    edges = edges,
                    filletStripes = filletStripes,
                    tangentialIntersectionEdges = tangentialIntersectionEdges,
                    rollingSetbackPoints = rollingSetbackPoints,
                    selectedVertexUseCount = selectedVertexUseCount,
                    collapsedTerminalBoundarySources = collapsedTerminalBoundarySources
                };
                // Contacts are ordered by support: the common face's rail gets the common point
                // and the other rail gets the pole. The centre out value is discarded.
                return rebuild.TryRebuildTruncatedStripe(commonFace, firstSourceEdge, pendingFirstRebuiltStripe, recorded, currentContact, exactCommonPoint, anchorRail,
                    out firstExactStripe, out firstExactSection, out GeoPoint _, out firstExactFailure,
                    commonIsFirst ? exactCommonPoint : exactPolePoint, commonIsFirst ? exactPolePoint : exactCommonPoint, null);
            }

            internal bool IxviToReplaceStripeMainRail(Face firstNeighbor, GeoPoint firstPole, GeoPoint wallJointPoint, ICurve2D p3, string p4)
            {
                // The setback face's boundary on the wall, from the pole to the wall joint, is replaced by an edge
                // it shares with the wall (on the given pcurve), registered as their seam: the wall's new rail.
                Edge provisional = EdgeFromPoints(wallSetbackFace, firstPole, wallJointPoint);
                if (provisional == null || p3 == null)
                {
                    TraceFilletStructure(p4 + " setback wall boundary not found");
                    return false;
                }
                return ShareBoundaryWithWall(provisional, wallSetbackFace, firstNeighbor, p3, p4, " setback wall boundary rejected: ");
            }

            internal void IxviToRetireConstructionRail(ICurve pointWall, string p1)
            {
                // A retired rail keeps its construction mark, so a face still built on it is recognised.
                if (pointWall == null) return;
                IxviToMarkConstructionOnlyRail(pointWall);
                // The origin becomes "retired-" followed by the stage label, so each retired rail
                // records the step that retired it.
                IxviToSetRailOrigin(pointWall, "retired-" + p1);
                TraceFilletStructure("construction rail retired stage=" + p1 + " curve=" + pointWall.GetType().Name);
            }

            internal bool IxviToShareCollapsedWallSection(Face firstStripeFace, IxviToFilletStripeData pendingFirstRebuiltStripe, ICurve firstSection, GeoPoint firstRaw, GeoPoint firstPole, out Edge firstCollapsedBoundary, out string firstCollapsedFailure, double collapsedWallTolerance, Face collapsedWallFace)
            {
                // The collapsed wall triangle takes the stripe's recorded section edge in place of its own
                // boundary from the raw contact to the pole.
                firstCollapsedBoundary = IxviToFindRecordedStripeSection(pendingFirstRebuiltStripe, firstStripeFace, firstSection, out bool reversed, out double residual, out ICurve2D _);
                // The caller's collapsedWallTolerance limits the residual here, not the corner
                // tolerance.
                if (firstCollapsedBoundary == null || residual > collapsedWallTolerance)
                {
                    firstCollapsedFailure = "recorded stripe section not found residual=" + residual.ToString("G17");
                    firstCollapsedBoundary = null;
                    return false;
                }
                // A straight line from the raw contact to the pole stands for the collapsed wall's
                // boundary. Only its two end points are used, to find that boundary on the wall
                // face.
                ICurve rawToPole = Line.TwoPoints(firstRaw, firstPole);
                return IxviToShareLensSection(rawToPole, firstCollapsedBoundary, reversed, null, firstStripeFace, pendingFirstRebuiltStripe, out firstCollapsedFailure, collapsedWallFace, false);
            }

            internal bool IxviToShareLensSection(ICurve pointLeft, Edge firstLensSection, bool firstLensReversed, ICurve2D firstLensPCurve, Face firstStripeFace, IxviToFilletStripeData pendingFirstRebuiltStripe, out string firstLensFailure, Face pointCornerFace, bool rebuildLensRailsByArcLength)
            {
                // The lens face gives up its own boundary along the lens curve and takes the stripe's section
                // edge there, so the two faces share it.
                firstLensFailure = null;
                if (pointCornerFace == null || pointLeft == null || firstLensSection?.Curve3D == null || firstLensSection.Vertex1 == null || firstLensSection.Vertex2 == null)
                {
                    firstLensFailure = "lens sharing input incomplete";
                    return false;
                }
                // A section already shared by two faces cannot take a third.
                if (firstLensSection.PrimaryFace != null && firstLensSection.SecondaryFace != null)
                {
                    firstLensFailure = "stripe section already has two faces";
                    return false;
                }
                Edge lensEdge = EdgeFromPoints(pointCornerFace, pointLeft.StartPoint, pointLeft.EndPoint);
                if (lensEdge == null)
                {
                    firstLensFailure = "lens boundary not found";
                    return false;
                }
                double direct = (lensEdge.Vertex1.Position | firstLensSection.Vertex1.Position) + (lensEdge.Vertex2.Position | firstLensSection.Vertex2.Position);
                double swapped = (lensEdge.Vertex1.Position | firstLensSection.Vertex2.Position) + (lensEdge.Vertex2.Position | firstLensSection.Vertex1.Position);
                // The lens face uses the section as it used its own edge, flipped when the vertex
                // pairing is swapped.
                bool forward = lensEdge.Forward(pointCornerFace) == (direct <= swapped);
                // The pcurve on the lens face is always projected afresh from the section's 3D
                // curve.
                ICurve2D onLens = pointCornerFace.Surface.GetProjectedCurve(firstLensSection.Curve3D, 0.0);
                if (onLens == null)
                {
                    firstLensFailure = "section projection onto the lens failed";
                    return false;
                }
                if (!forward) onLens.Reverse();
                double tolerance = Math.Max(Math.Abs(radius) * 1e-5, Precision.eps * 1000.0) * 20.0;
                // The replacement accepts 20 corner tolerances of mismatch.
                if (!pointCornerFace.ReplaceEdgeKnownDirection(lensEdge, firstLensSection, forward, true, tolerance, true, onLens, false))
                {
                    firstLensFailure = "lens boundary replacement failed";
                    return false;
                }
                TraceFilletStructure("lens section shared stripe=" + (firstStripeFace?.GetHashCode().ToString() ?? "null") + " reversed=" + firstLensReversed + " arcLength=" + rebuildLensRailsByArcLength);
                return true;
            }

            internal bool IxviToStripeHasRecordedContactSection(IxviToFilletStripeData firstIxvitoRecord, ICurve firstSection, double cornerTolerance)
            {
                // One of the stripe's recorded section edges runs between the section's ends.
                if (firstIxvitoRecord == null || firstSection == null) return false;
                foreach (Edge recorded in new[] { firstIxvitoRecord.SectionEdge1, firstIxvitoRecord.SectionEdge2 })
                {
                    if (recorded?.Curve3D == null) continue;
                    GeoPoint start = recorded.Curve3D.StartPoint, end = recorded.Curve3D.EndPoint;
                    // Example: with cornerTolerance 1e-4, a recorded section whose ends lie within
                    // 2e-3 of the section's ends, in either direction, counts.
                    if (Math.Min(Math.Max(start | firstSection.StartPoint, end | firstSection.EndPoint), Math.Max(start | firstSection.EndPoint, end | firstSection.StartPoint)) <= cornerTolerance * 20.0) return true;
                }
                return false;
            }

            internal void IxviToTrackPlanarPerimeterCornerBoundary(Face firstNeighbor, Edge firstSourceEdge, IxviToFilletStripeData firstPointCornerStripe, GeoPoint firstPole)
            {
                // The wall keeps track of the corner: the stripe's rail on it, which ends at the pole, is registered
                // as the seam between wall and stripe (the setback points are recorded by the caller).
                if (firstNeighbor == null || firstSourceEdge == null || firstPointCornerStripe?.StripeFace == null) return;
                Edge rail = ReferenceEquals(firstPointCornerStripe.Support1, firstNeighbor) ? firstPointCornerStripe.TangentRailOnSupport1
                    : ReferenceEquals(firstPointCornerStripe.Support2, firstNeighbor) ? firstPointCornerStripe.TangentRailOnSupport2 : null;
                // Overwrites any earlier seam entry for the same rail. A wall that is neither
                // support adds nothing but is still traced.
                if (rail != null) tangentialIntersectionEdges[rail] = new Tuple<Face, Face>(firstNeighbor, firstPointCornerStripe.StripeFace);
                TraceFilletStructure("corner boundary tracked wall=" + firstNeighbor.GetHashCode() + " rail=" + (rail?.GetHashCode().ToString() ?? "null") + " pole=" + firstPole.ToString());
            }

            internal ICurve IxviToTrimCurve(ICurve wallRail, double wallSplitParameter, double wallSplitParameter2)
            {
                // A non-finite parameter, or a range whose second parameter is not more than
                // Precision.eps above the first, gives null.
                if (wallRail == null || !double.IsFinite(wallSplitParameter) || !double.IsFinite(wallSplitParameter2) || wallSplitParameter2 - wallSplitParameter <= Precision.eps) return null;
                try
                {
                    ICurve trimmed = wallRail.Clone();
                    // The original curve stays untouched; only the clone is trimmed, and a
                    // throwing trim yields null.
                    trimmed.Trim(wallSplitParameter, wallSplitParameter2);
                    return trimmed;
                }
                catch
                {
                    return null;
                }
            }

            internal bool IxviToTryFindSelfOverlapBoundary(Face commonFace, IxviToFilletStripeData firstIxvitoRecord, Edge firstCommonRail, GeoPoint firstRaw, ICurve2D firstMainRail, IxviToFilletStripeData secondIxvitoRecord, Edge secondCommonRail, GeoPoint secondRaw, ICurve2D secondMainRail, double overlapSearchTolerance, out GeoPoint2D overlapUv, out GeoPoint overlapPoint, out bool overlapIsFinite, out string overlapFailure)
            {
                // Where the two stripes' main rails on the common face cross: straight rails as infinite lines,
                // curved rails at the crossing nearest both raw contacts.
                overlapUv = GeoPoint2D.Origin;
                overlapPoint = GeoPoint.Origin;
                overlapIsFinite = false;
                overlapFailure = null;
                if (commonFace?.Surface == null || firstMainRail == null || secondMainRail == null)
                {
                    overlapFailure = "main rails missing";
                    return false;
                }
                // Two straight rails succeed whenever they are not parallel. overlapIsFinite then
                // tells whether the crossing lies on both segments, with parameters in [0,1] plus
                // 1e-9 slack.
                if (firstMainRail is Line2D firstLine && secondMainRail is Line2D secondLine)
                {
                    if (!Geometry.IntersectLL(firstLine.StartPoint, firstLine.EndPoint, secondLine.StartPoint, secondLine.EndPoint, out overlapUv))
                    {
                        overlapFailure = "main rails are parallel";
                        return false;
                    }
                    overlapPoint = commonFace.Surface.PointAt(overlapUv);
                    double firstPosition = firstLine.PositionOf(overlapUv), secondPosition = secondLine.PositionOf(overlapUv);
                    overlapIsFinite = firstPosition >= -1e-9 && firstPosition <= 1.0 + 1e-9 && secondPosition >= -1e-9 && secondPosition <= 1.0 + 1e-9;
                    return true;
                }
                double best = double.MaxValue;
                foreach (GeoPoint2DWithParameter intersection in firstMainRail.Intersect(secondMainRail))
                {
                    GeoPoint point = commonFace.Surface.PointAt(intersection.p);
                    // In the curved case, each crossing is scored by the sum of its distances to
                    // both raw contacts.
                    double score = (point | firstRaw) + (point | secondRaw);
                    if (double.IsFinite(score) && score < best)
                    {
                        best = score;
                        overlapUv = intersection.p;
                        overlapPoint = point;
                    }
                }
                // The chosen crossing must lie within overlapSearchTolerance of both raw contacts.
                if (best == double.MaxValue || Math.Max(overlapPoint | firstRaw, overlapPoint | secondRaw) > overlapSearchTolerance)
                {
                    overlapFailure = best == double.MaxValue ? "main rails do not cross" : "rail crossing beyond the search tolerance";
                    return false;
                }
                // In the curved case, every success is reported as finite.
                overlapIsFinite = true;
                return true;
            }

            internal bool IxviToTryGetChordTangent2D(Edge firstSourceEdge, Face firstStripeFace, GeoPoint firstRaw, out GeoVector2D firstChordTangent)
            {
                // The direction of the stripe's rail through the raw contact, in the parameters of the support
                // that carries that rail, turned to run along the common chord.
                firstChordTangent = GeoVector2D.NullVector;
                // Pending rebuilt stripes on the same face take precedence over the committed
                // record in filletStripes.
                IxviToFilletStripeData stripe = new[] { pendingFirstRebuiltStripe, pendingSecondRebuiltStripe }.FirstOrDefault(s => s?.StripeFace == firstStripeFace);
                if (stripe == null && firstSourceEdge != null) filletStripes.TryGetValue(firstSourceEdge, out stripe);
                if (stripe == null) return false;
                Edge rail = null;
                Face support = null;
                double best = double.MaxValue;
                // Of the two rails, the one nearer the raw contact is used, together with its
                // support.
                foreach ((Edge candidate, Face candidateSupport) in new[] { (stripe.TangentRailOnSupport1, stripe.Support1), (stripe.TangentRailOnSupport2, stripe.Support2) })
                {
                    if (candidate?.Curve3D == null || candidateSupport?.Surface == null) continue;
                    double distance = candidate.Curve3D.DistanceTo(firstRaw);
                    if (distance < best)
                    {
                        best = distance;
                        rail = candidate;
                        support = candidateSupport;
                    }
                }
                if (rail == null) return false;
                // Tangent at the clamped foot parameter of the raw contact.
                GeoVector tangent = rail.Curve3D.DirectionAt(Math.Max(0.0, Math.Min(1.0, rail.Curve3D.PositionOf(firstRaw))));
                GeoPoint2D uv = support.Surface.PositionOf(firstRaw);
                GeoVector su = support.Surface.UDirection(uv), sv = support.Surface.VDirection(uv);
                // least squares: a·su + b·sv = tangent
                double uu = su * su, uv2 = su * sv, vv = sv * sv, det = uu * vv - uv2 * uv2;
                // The system is singular when the surface derivatives are parallel or vanish; then
                // no tangent is given.
                if (tangent.IsNullVector() || Math.Abs(det) <= 1e-20) return false;
                // Cramer's rule on the normal equations [uu uv; uv vv]·(a,b) = (su·t, sv·t).
                // Example: orthonormal su and sv give a = su·t and b = sv·t.
                double a = (vv * (su * tangent) - uv2 * (sv * tangent)) / det;
                double b = (uu * (sv * tangent) - uv2 * (su * tangent)) / det;
                firstChordTangent = new GeoVector2D(a, b);
                if (firstChordTangent.Length <= 1e-20) return false;
                // The result is oriented along commonChord. A zero commonChord gives a zero dot
                // product and leaves the result as computed.
                if (firstChordTangent * commonChord < 0.0) firstChordTangent = -firstChordTangent;
                return true;
            }

            internal bool IxviToTryGetSourceBoundaryTangent(Edge firstSourceEdge, out GeoVector mixedFirstSourceDirection)
            {
                // The unit tangent of the source edge leaving the vertex it shares with another selected edge.
                mixedFirstSourceDirection = GeoVector.NullVector;
                if (firstSourceEdge?.Curve3D == null || firstSourceEdge.Vertex1 == null || firstSourceEdge.Vertex2 == null) return false;
                bool atStart = edges.Any(e => e != firstSourceEdge && (e.Vertex1 == firstSourceEdge.Vertex1 || e.Vertex2 == firstSourceEdge.Vertex1));
                bool atEnd = edges.Any(e => e != firstSourceEdge && (e.Vertex1 == firstSourceEdge.Vertex2 || e.Vertex2 == firstSourceEdge.Vertex2));
                // Exactly one end must touch another selected edge. An edge joined at both ends,
                // or at neither, is rejected.
                if (atStart == atEnd) return false;
                // At the end, EndDirection is negated so that the vector leaves the vertex into
                // the edge.
                GeoVector direction = atStart ? firstSourceEdge.Curve3D.StartDirection : -firstSourceEdge.Curve3D.EndDirection;
                if (direction.IsNullVector()) return false;
                mixedFirstSourceDirection = direction.Normalized;
                return true;
            }

            internal bool IxviToTryGetSourceEndpointNeighborhoodTangent(Edge firstSourceEdge, out GeoVector pointFirstSourceDirection)
            {
                // The chord from the shared vertex to the source edge's point 1% further on, as a unit vector.
                pointFirstSourceDirection = GeoVector.NullVector;
                if (firstSourceEdge?.Curve3D == null || firstSourceEdge.Vertex1 == null || firstSourceEdge.Vertex2 == null) return false;
                bool atStart = edges.Any(e => e != firstSourceEdge && (e.Vertex1 == firstSourceEdge.Vertex1 || e.Vertex2 == firstSourceEdge.Vertex1));
                bool atEnd = edges.Any(e => e != firstSourceEdge && (e.Vertex1 == firstSourceEdge.Vertex2 || e.Vertex2 == firstSourceEdge.Vertex2));
                if (atStart == atEnd) return false;
                // Example at the end: PointAt(0.99) minus EndPoint, which points back into the
                // edge like the start case does.
                GeoVector chord = atStart ? firstSourceEdge.Curve3D.PointAt(0.01) - firstSourceEdge.Curve3D.StartPoint : firstSourceEdge.Curve3D.PointAt(0.99) - firstSourceEdge.Curve3D.EndPoint;
                if (chord.IsNullVector()) return false;
                pointFirstSourceDirection = chord.Normalized;
                return true;
            }

            public Edge mixedConvexConcaveInwardEndpointEdge;

            public bool mixedConvexConcavePlanarPerimeterCandidate;

            /// <summary>
            /// Set by commitEdgeFaceMutations to whether its last call committed any rebuilt
            /// stripe.
            /// </summary>
            public bool overlapTruncationCommitted;

            /// <summary>
            /// Pending stripe slots: kept out of filletStripes until commitEdgeFaceMutations writes
            /// the rebuilt ones and clears all four.
            /// </summary>
            public IxviToFilletStripeData pendingFirstOriginalStripe;

            public IxviToFilletStripeData pendingFirstRebuiltStripe;

            public IxviToFilletStripeData pendingSecondOriginalStripe;

            public IxviToFilletStripeData pendingSecondRebuiltStripe;

            public double radius;

            public Dictionary<(Face, Vertex), GeoPoint> rollingSetbackPoints;

            /// <summary>
            /// Handed to every stripe rebuild state this class creates.
            /// </summary>
            public Dictionary<Vertex, int> selectedVertexUseCount;

            public Dictionary<Edge, Tuple<Face, Face>> tangentialIntersectionEdges;

            internal void TraceFilletStructure(string p0)
            {
                IxviToTraceFillet(p0);
            }

            internal void TrackMixedConvexConcaveInwardSetbackBoundary(Face firstNeighbor, Edge firstSourceEdge, IxviToFilletStripeData firstRebuiltForOwnership, GeoPoint firstPole)
            {
                // The same bookkeeping as at a planar perimeter corner: the rebuilt stripe's seam on the wall.
                IxviToTrackPlanarPerimeterCornerBoundary(firstNeighbor, firstSourceEdge, firstRebuiltForOwnership, firstPole);
            }

            internal bool TryCreateCornerSectionCircle(ICurve firstSection, GeoPoint firstCenter, out GeoPoint firstRaw, out GeoPoint firstPole, double cornerTolerance, Vertex jointVertex, Face commonFace)
            {
                // The section's end on the common face is the raw contact, its other end the pole on the wall;
                // both ends lie one radius from the centre.
                firstRaw = GeoPoint.Origin;
                firstPole = GeoPoint.Origin;
                if (firstSection == null || commonFace?.Surface == null) return false;
                GeoPoint start = firstSection.StartPoint, end = firstSection.EndPoint;
                double startGap = commonFace.Surface.GetDistance(start), endGap = commonFace.Surface.GetDistance(end);
                // The end nearer the common face's surface is the raw contact, the start on a tie.
                // Both outputs are set even when the method then returns false.
                firstRaw = startGap <= endGap ? start : end;
                firstPole = startGap <= endGap ? end : start;
                // Fails when neither end is within 20 corner tolerances of the common face, or
                // when the two ends lie within one corner tolerance of each other.
                if (Math.Min(startGap, endGap) > cornerTolerance * 20.0 || (firstRaw | firstPole) <= cornerTolerance) return false;
                // Each end must be within max(20·cornerTolerance, 0.1% of the radius) of one
                // radius from the centre. Example: radius 5 and cornerTolerance 1e-4 give a slack
                // of 0.005.
                return Math.Abs((firstRaw | firstCenter) - Math.Abs(radius)) <= Math.Max(cornerTolerance * 20.0, Math.Abs(radius) * 1e-3)
                    && Math.Abs((firstPole | firstCenter) - Math.Abs(radius)) <= Math.Max(cornerTolerance * 20.0, Math.Abs(radius) * 1e-3);
            }

            public Edge wallJointTopologyEdge;

            /// <summary>
            /// Face whose wall boundary IxviToReplaceStripeMainRail replaces; it must be set before
            /// that call.
            /// </summary>
            public Face wallSetbackFace;
        }

        partial class FilletJunctionContext
        {
            public HashSet<Face> calculationOnlyJunctionFaces;

            public HashSet<Edge> consumedCalculationRailTombstones;

            public double endpointTolerance;

            internal bool HasCurrentCalculationRailOwner(Edge constructionRail)
            {
                // The rail still has an owner while a junction face or a raw fillet face lists it among its edges.
                if (constructionRail == null) return false;
                // Ownership is checked by reference across the junction faces, the
                // calculation-only junction faces and each raw fillet's face (Item2). Any missing
                // collection is skipped.
                if (junctionFaces != null && junctionFaces.Any(face => face != null && face.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail)))) return true;
                if (calculationOnlyJunctionFaces != null && calculationOnlyJunctionFaces.Any(face => face != null && face.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail)))) return true;
                return rawFillets != null && rawFillets.Values.Any(item => item?.Item2 != null && item.Item2.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail)));
            }

            internal bool IsCalculationOnlyRail(Edge constructionRail)
            {
                if (constructionRail?.Curve3D == null) return false;
                // A tombstoned rail stays a calculation rail even after its mark is removed.
                if (consumedCalculationRailTombstones != null && consumedCalculationRailTombstones.Contains(constructionRail)) return true;
                // A tombstone, checked first, outranks the physical mark; the physical mark
                // outranks the calculation mark.
                if (IxviToIsPhysicalCurvedJunctionRail(constructionRail.Curve3D)) return false;
                // && binds tighter than ||, so the pending set counts only when it exists.
                return IsCalculationRail(constructionRail) || pendingJunctionCalculationRails != null && pendingJunctionCalculationRails.Contains(constructionRail);
            }

            internal bool IsProvisionalCalculationRail(Edge provisionalBoundary)
            {
                // Provisional: a calculation rail that has not been consumed yet.
                return IsCalculationOnlyRail(provisionalBoundary) && !(consumedCalculationRailTombstones != null && consumedCalculationRailTombstones.Contains(provisionalBoundary));
            }

            public List<Face> junctionFaces;

            public HashSet<Edge> pendingJunctionCalculationRails;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Action<string> trace;

            internal bool TryDeleteCalculationRailTarget(Edge constructionRail, string stage)
            {
                if (constructionRail?.Curve3D == null) return false;
                // A rail that a raw fillet still uses as its stripe boundary is not deleted.
                if (rawFillets != null && rawFillets.Values.Any(item => item?.Item2 != null && item.Item2.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail))))
                {
                    trace?.Invoke("calculation rail target kept by stripe stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString());
                    return false;
                }
                // Deletion here only removes the curve's calculation mark; the edge stays attached
                // to its faces and vertices. Only raw fillet faces can veto; junction faces that
                // still list the rail cannot.
                IxviToUnmarkCalculationRail(constructionRail.Curve3D);
                trace?.Invoke("calculation rail target deleted stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString());
                return true;
            }

            internal void TryTransferCalculationRailIdentity(Edge constructionRail, Edge physicalReplacement)
            {
                // The replacement takes over the rail's origin, unless it already has one; it stays physical.
                if (constructionRail?.Curve3D == null || physicalReplacement?.Curve3D == null || ReferenceEquals(constructionRail, physicalReplacement)) return;
                // Only a replacement whose origin reads "unmarked" takes over. Example: rail
                // origin X and replacement "unmarked" give a replacement with origin X. The trace
                // line is written in both cases.
                if (IxviToGetRailOrigin(physicalReplacement.Curve3D) == "unmarked") IxviToSetRailOrigin(physicalReplacement.Curve3D, IxviToGetRailOrigin(constructionRail.Curve3D));
                trace?.Invoke("calculation rail identity transferred rail=" + constructionRail.GetHashCode().ToString() + " replacement=" + physicalReplacement.GetHashCode().ToString());
            }
        }

        partial class FullRectangularEndScope
        {
            internal Face FindFrontNeighbourFace(Edge e, Face front)
            {
                if (e == null || front == null) return null;
                // Returns the face across e from front. The result is null when front is neither
                // of e's faces, and it can be null when e has no other face.
                if (ReferenceEquals(e.PrimaryFace, front)) return e.SecondaryFace;
                return ReferenceEquals(e.SecondaryFace, front) ? e.PrimaryFace : null;
            }
        }

        partial class PlaneLinearExtendedScope
        {
            internal void TraceEndpointWireCurves(string p0, IEnumerable<ICurve2D> rebuilt, ref TraceLabelScope details)
            {
                // Dumps the endpoint wire's 2D curves while the local trace is on.
                if (!traceLocal || rebuilt == null) return;
                int index = 0;
                foreach (ICurve2D curve in rebuilt)
                {
                    // One line per curve: index, type name and 2D start and end points, or "null"
                    // for a missing curve.
                    Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + details.label + " " + p0 + " curve " + index.ToString()
                        + " " + (curve == null ? "null" : curve.GetType().Name + " " + curve.StartPoint.ToString() + " -> " + curve.EndPoint.ToString()));
                    index++;
                }
            }

            internal Face RejectWire(string p0, ref TraceLabelScope details)
            {
                // Always null, so a caller can write "return extendedScope.RejectWire(...)".
                if (traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + details.label + " reject: " + p0);
                return null;
            }

            internal bool EndFaceInCandidatePlane(Face endFace0, ref CandidatePlaneScope detail)
            {
                // The end face lies in the candidate plane: parallel normals and the plane's origin on the end face's plane.
                if (!(endFace0?.Surface is PlaneSurface endPlane) || detail.candidatePlane == null) return false;
                // Example: radius 2 gives a distance tolerance of max(2e-4, 1000·Precision.eps).
                double tolerance = Math.Max(radius * 1e-4, Precision.eps * 1000.0);
                GeoVector endNormal = endPlane.Normal, candidateNormal = detail.candidatePlane.Normal;
                if (endNormal.IsNullVector() || candidateNormal.IsNullVector()) return false;
                // The absolute cosine must be within 1e-9 of 1, so opposite normals also count as
                // the same plane.
                return Math.Abs(endNormal.Normalized * candidateNormal.Normalized) >= 1.0 - 1e-9 && endPlane.GetDistance(detail.candidatePlane.Location) <= tolerance;
            }
        }

        partial class RectangularRimScope
        {
            public double radius;

            public Face result;

            public double tolerance;
        }

        partial class RoundEdgesState
        {
            internal Shell AcceptClosedCandidate(IEnumerable<Shell> sewn, string p1, ref PlaneLinearLocalFilletContext context, ref PlaneLinearLocalFilletGeometry geometry)
            {
                // Exactly one closed shell whose volume stays within half the original volume of it.
                Shell[] shells = sewn?.Where(shell => shell != null).ToArray() ?? new Shell[0];
                // No shells, or more than one, means no candidate.
                Shell candidate = shells.Length == 1 ? shells[0] : null;
                double volume = 0.0;
                // Closed means the shell has no open edges.
                bool closed = candidate != null && candidate.OpenEdges.Length == 0;
                if (closed)
                {
                    try
                    {
                        // A failed volume evaluation is read as 0, which rejects the candidate.
                        volume = Math.Abs(candidate.Volume(Precision.eps));
                    }
                    catch
                    {
                        volume = 0.0;
                    }
                }
                // Example: an original volume of 100 accepts volumes from 50 to 150. With an
                // original volume at or below Precision.eps, any positive closed volume passes.
                bool accepted = closed && volume > Precision.eps && (geometry.originalVolume <= Precision.eps || Math.Abs(volume - geometry.originalVolume) <= geometry.originalVolume * 0.5);
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] candidate " + p1 + " shells=" + shells.Length + " closed=" + closed + " volume=" + volume.ToString("G17") + " accepted=" + accepted);
                return accepted ? candidate : null;
            }

            public Edge[] edges;

            internal ICurve ExtendSpineCurve(ICurve spine, double p1, ref PlaneLinearLocalFilletContext context)
            {
                // Curves that cannot be extended (only lines and arcs can) are kept as they are.
                ICurve extended = spine.Clone();
                // Extends a clone by p1 at both ends. When Extend reports false, the original
                // spine object is returned, not the clone.
                if (extended.Extend(p1, p1)) return extended;
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] spine " + spine.GetType().Name + " not extended");
                return spine;
            }

            internal Face FindEndFaceAtCorner(GeoPoint position, ref PlaneLinearLocalFilletContext context)
            {
                // The face through the corner that is neither fillet support; of several, the one most across
                // the rounded edge.
                double tolerance = Math.Max(context.filletRadius * 1e-4, Precision.eps * 1000.0);
                GeoVector edgeDirection = context.edgeToRound.Vertex2.Position - context.edgeToRound.Vertex1.Position;
                if (edgeDirection.IsNullVector()) return null;
                edgeDirection.Norm();
                Face best = null;
                double bestAlignment = -1.0;
                foreach (Face face in context.sourceShell.Faces)
                {
                    // Excludes the context's primary and secondary faces and both faces of the
                    // edge being rounded.
                    if (face?.Surface == null || face == context.primaryFace || face == context.secondaryFace || face == context.edgeToRound.PrimaryFace || face == context.edgeToRound.SecondaryFace) continue;
                    // The face must have a vertex at the corner within tolerance.
                    if (!face.Vertices.Any(vertex => (vertex.Position | position) <= tolerance)) continue;
                    GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(position));
                    if (normal.IsNullVector()) continue;
                    // The absolute cosine between the face normal at the corner and the edge
                    // direction: 1 for a face square across the edge, 0 for one along it. The
                    // first face with a greater value wins.
                    double alignment = Math.Abs(normal.Normalized * edgeDirection);
                    if (alignment > bestAlignment)
                    {
                        bestAlignment = alignment;
                        best = face;
                    }
                }
                return best;
            }

            internal bool IsCurvedSideFace(Face sideFace)
            {
                // Any non-planar surface counts as curved; a null face or surface does not.
                return sideFace?.Surface != null && !(sideFace.Surface is PlaneSurface);
            }

            internal void IxviToFilletTrace(string p0)
            {
                IxviToTraceFillet(p0);
            }

            internal bool IxviToIsValidTangentSurfaceReplacementResult(Shell exactCylinderReplacement, string p1, ref SinglePlanePlaneEdgeContext single)
            {
                // A concave edge's fillet adds material: the replacement is one closed shell with a curved face
                // and more volume than the shell it replaces.
                if (exactCylinderReplacement == null) return false;
                bool closed = exactCylinderReplacement.OpenEdges.Length == 0;
                bool curved = exactCylinderReplacement.Faces.Any(face => face?.Surface != null && !(face.Surface is PlaneSurface));
                double before = 0.0, after = 0.0;
                try
                {
                    // Volumes of the shell being rounded (toRound) and of the replacement. If
                    // either evaluation throws, the replacement's volume stays 0 and the "more
                    // volume" test fails.
                    before = Math.Abs(toRound.Volume(Precision.eps));
                    after = Math.Abs(exactCylinderReplacement.Volume(Precision.eps));
                }
                catch
                {
                }
                bool valid = closed && curved && after > before;
                IxviToFilletTrace("single plane-plane " + p1 + " result closed=" + closed + " curved=" + curved + " volume=" + before.ToString("G17") + "->" + after.ToString("G17") + " valid=" + valid);
                return valid;
            }

            internal bool IxviToTryPlanePlaneChainPathBuilder(ref SinglePlanePlaneEdgeContext single)
            {
                // The extended-surface builder runs along a path: the edge must make an open one.
                Path chainPath = null;
                try
                {
                    // A single clone of the edge's curve is turned into an open path; an exception
                    // leaves chainPath null.
                    chainPath = Path.FromSegments(new ICurve[] { single.edge.Curve3D.Clone() }, false);
                }
                catch
                {
                }
                bool usable = chainPath != null && !chainPath.IsClosed;
                IxviToFilletTrace("single plane-plane chain path " + (usable ? "built" : "rejected"));
                return usable;
            }

            internal void OrderCurveEndsByCorners(ICurve curve3D, out GeoPoint primaryStart, out GeoPoint primaryEnd, ref PlaneLinearLocalFilletGeometry geometry)
            {
                // The end nearer corner0 becomes the start, judged by the sum of both end distances.
                double direct = (curve3D.StartPoint | geometry.corner0) + (curve3D.EndPoint | geometry.corner1);
                double swapped = (curve3D.StartPoint | geometry.corner1) + (curve3D.EndPoint | geometry.corner0);
                // Example: the curve starts at corner1 and ends at corner0, so swapped is about 0
                // < direct and the two ends are exchanged.
                primaryStart = direct <= swapped ? curve3D.StartPoint : curve3D.EndPoint;
                primaryEnd = direct <= swapped ? curve3D.EndPoint : curve3D.StartPoint;
            }

            internal Shell PlaneLinearLocalFail(string p0, ref PlaneLinearLocalFilletContext context)
            {
                // Traces the reason under the local flag and returns null, so callers can write
                // return PlaneLinearLocalFail(...).
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] rejected: " + p0);
                return null;
            }

            public double radius;

            /// <summary>
            /// Shell whose volume is the baseline in the tangent-surface replacement check.
            /// </summary>
            public Shell toRound;

            internal bool TryGetEndSectionCurve(Face endFace0, GeoPoint position, out GeoPoint primaryEnd0, out GeoPoint secondaryEnd0, out ICurve2D sectionPCurve0, ref PlaneLinearLocalFilletContext context, ref PlaneLinearLocalFilletGeometry geometry)
            {
                // The end face cuts both full tangent curves (the hits nearest the corner are the ends) and the
                // full fillet surface; the cut between the two ends, in the fillet's parameter space, is the
                // section that closes the fillet at this corner.
                primaryEnd0 = GeoPoint.Origin;
                secondaryEnd0 = GeoPoint.Origin;
                sectionPCurve0 = null;
                if (endFace0?.Surface == null || geometry.fullFillet == null) return false;
                BoundingRect endBounds = endFace0.GetUVBounds();
                // Inflated by 10% of the larger side plus the fillet radius. Example: bounds of 10
                // by 4 with radius 1 grow by 2.
                endBounds.Inflate(Math.Max(endBounds.Width, endBounds.Height) * 0.1 + context.filletRadius);
                GeoPoint? primaryHit = null, secondaryHit = null;
                for (int side = 0; side < 2; ++side)
                {
                    // Side 0 intersects the full primary tangent curve, side 1 the secondary one.
                    // A side without any hit ends the method.
                    endFace0.Surface.Intersect(side == 0 ? geometry.fullPrimaryTangentCurve : geometry.fullSecondaryTangentCurve, endBounds, out GeoPoint[] ips, out GeoPoint2D[] _, out double[] _);
                    if (ips == null || ips.Length == 0) return false;
                    GeoPoint nearest = ips.OrderBy(ip => ip | position).First();
                    if (side == 0) primaryHit = nearest;
                    else secondaryHit = nearest;
                }
                primaryEnd0 = primaryHit.Value;
                secondaryEnd0 = secondaryHit.Value;
                ICurve[] cuts = geometry.fullFillet.Surface.Intersect(geometry.fullFillet.GetUVBounds(), endFace0.Surface, endBounds);
                if (cuts == null || cuts.Length == 0) return false;
                GeoPoint first = primaryEnd0, second = secondaryEnd0;
                // Of all the cuts, the one passing closest to both ends is chosen.
                ICurve cut = cuts.OrderBy(curve => curve.DistanceTo(first) + curve.DistanceTo(second)).First();
                // 3% of the fillet radius. Both ends must be that close to the chosen cut, and the
                // trim uses the same tolerance.
                double trimTolerance = Math.Max(context.filletRadius * 0.03, Precision.eps * 1000.0);
                if (cut.DistanceTo(first) > trimTolerance || cut.DistanceTo(second) > trimTolerance) return false;
                ICurve section = IxviToTrimCurveBetween(cut, first, second, trimTolerance);
                if (section == null) return false;
                sectionPCurve0 = geometry.fullFillet.Surface.GetProjectedCurve(section, 0.0);
                if (sectionPCurve0 == null) return false;
                // The section pcurve is moved into the full fillet's domain before it is returned.
                SurfaceHelper.AdjustPeriodic(geometry.fullFillet.Surface, geometry.fullFillet.Domain, sectionPCurve0);
                return true;
            }

            internal bool TryGetTangentPCurves(Face fullFillet, Face primaryFace, Face secondaryFace, ICurve section, out ICurve2D primaryPCurve, out ICurve2D secondaryPCurve)
            {
                // The swept fillet face has the section at both ends; the edges swept by the section's start and
                // end points are the tangent curves on the primary and the secondary support.
                primaryPCurve = null;
                secondaryPCurve = null;
                if (fullFillet == null || section == null) return false;
                // A millionth of the section's length, at least 100·Precision.eps.
                double tolerance = Math.Max(section.Length * 1e-6, Precision.eps * 100.0);
                foreach (Edge edge in fullFillet.AllEdges)
                {
                    if (edge?.Curve3D == null) continue;
                    GeoPoint start = edge.Curve3D.StartPoint, end = edge.Curve3D.EndPoint;
                    // the section edge at the spine's start
                    if (Math.Min(Math.Max(start | section.StartPoint, end | section.EndPoint), Math.Max(start | section.EndPoint, end | section.StartPoint)) <= tolerance) continue;
                    ICurve2D pcurve = edge.Curve2D(fullFillet);
                    if (pcurve == null) continue;
                    // Edges touching the section's start carry the primary tangent curve, those
                    // touching its end the secondary one. A later match overwrites an earlier one.
                    if (Math.Min(start | section.StartPoint, end | section.StartPoint) <= tolerance) primaryPCurve = pcurve.Clone();
                    else if (Math.Min(start | section.EndPoint, end | section.EndPoint) <= tolerance) secondaryPCurve = pcurve.Clone();
                }
                return primaryPCurve != null && secondaryPCurve != null;
            }

            internal bool TryMakeSupportBasedSection(Face primaryFace, Face secondaryFace, ICurve spine, double filletRadius, out Ellipse section, object p5, object p6)
            {
                // The section is the arc about the spine's start point from the foot point on the primary support
                // to the foot point on the secondary support, in the plane normal to the spine.
                section = null;
                if (primaryFace?.Surface == null || secondaryFace?.Surface == null || spine == null || filletRadius <= Precision.eps) return false;
                GeoPoint center = spine.StartPoint;
                GeoVector direction = spine.StartDirection;
                if (direction.IsNullVector()) return false;
                direction.Norm();
                // Foot points of the spine's start on each support, found through PositionOf and
                // PointAt.
                GeoPoint primaryContact = primaryFace.Surface.PointAt(primaryFace.Surface.PositionOf(center));
                GeoPoint secondaryContact = secondaryFace.Surface.PointAt(secondaryFace.Surface.PositionOf(center));
                GeoVector toPrimary = primaryContact - center;
                GeoVector toSecondary = secondaryContact - center;
                // Components along the spine are removed, so both radii lie in the section plane.
                toPrimary = toPrimary - (toPrimary * direction) * direction;
                toSecondary = toSecondary - (toSecondary * direction) * direction;
                // Each foot point must lie one radius from the spine (1% slack).
                if (Math.Abs(toPrimary.Length - filletRadius) > filletRadius * 0.01 || Math.Abs(toSecondary.Length - filletRadius) > filletRadius * 0.01) return false;
                toPrimary.Norm();
                toSecondary.Norm();
                // across completes the plane's second axis toward the secondary foot. Nearly
                // parallel radii leave no plane.
                GeoVector across = toSecondary - (toSecondary * toPrimary) * toPrimary;
                if (across.Length <= 1e-9) return false;
                // The sweep is the angle between the two radii, with acos clamped to [-1,1].
                // Example: perpendicular supports give 90 degrees.
                double sweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, toPrimary * toSecondary)));
                section = Ellipse.Construct();
                // The arc starts at the primary foot point and sweeps toward the secondary one.
                section.SetArcPlaneCenterRadiusAngles(new Plane(center, toPrimary, across.Normalized), center, filletRadius, 0.0, sweep);
                return true;
            }

            internal bool TryNormalizeSpineCurve(ICurve spine, out ICurve normalizedSpine, ref PlaneLinearLocalFilletContext context)
            {
                // An approximated spine that is straight within the local precision becomes an exact line.
                normalizedSpine = null;
                // A null spine or one that is already a Line is left alone, as is a closed spine
                // whose ends lie within Precision.eps.
                if (spine == null || spine is Line) return false;
                GeoPoint start = spine.StartPoint, end = spine.EndPoint;
                GeoVector chord = end - start;
                if (chord.Length <= Precision.eps) return false;
                // Example: filletRadius 1 gives a tolerance of max(1e-5, 1000·Precision.eps).
                double tolerance = Math.Max(context.filletRadius * 1e-5, Precision.eps * 1000.0);
                for (int i = 1; i < 16; ++i)
                {
                    GeoPoint point = spine.PointAt(i / 16.0);
                    // Distance of each of the 15 interior samples from the chord's line: the cross
                    // product's length divided by the chord length.
                    if (((point - start) ^ chord).Length / chord.Length > tolerance) return false;
                }
                normalizedSpine = Line.TwoPoints(start, end);
                if (context.traceLocal)
                    Console.Error.WriteLine("[RoundEdges plane-linear] spine " + spine.GetType().Name + " normalized to line");
                return true;
            }

            internal Shell TryPlaneLinearConvexCut(ref PlaneLinearLocalFilletContext context)
            {
                // A straight convex edge is rounded by subtracting a prism along the edge whose section is the
                // region between the fillet arc and the corner, widened outwards beyond both supports.
                Edge edge = context.edgeToRound;
                double filletRadius = context.filletRadius;
                if (!(edge?.Curve3D is Line) || edge.PrimaryFace?.Surface == null || edge.SecondaryFace?.Surface == null)
                    return PlaneLinearLocalFail("convex cut needs a straight edge", ref context);
                Face primaryFace = edge.PrimaryFace, secondaryFace = edge.SecondaryFace;
                // The edge's vertices define the straight edge; its direction is normalised below
                // for the projections.
                GeoPoint p0 = edge.Vertex1.Position, p1 = edge.Vertex2.Position;
                GeoVector direction = p1 - p0;
                if (direction.IsNullVector()) return PlaneLinearLocalFail("convex cut degenerate edge", ref context);
                direction.Norm();
                GeoPoint middle = MidPoint(p0, p1);
                try
                {
                    // the fillet centre: where both supports, offset inwards by the radius, meet beside the edge
                    ISurface primaryOffset = primaryFace.Surface.GetOffsetSurface(-filletRadius);
                    ISurface secondaryOffset = secondaryFace.Surface.GetOffsetSurface(-filletRadius);
                    if (primaryOffset == null || secondaryOffset == null) return PlaneLinearLocalFail("convex cut offset surface null", ref context);
                    // The offset surfaces are bounded by their base faces' parameter ranges before
                    // they are intersected.
                    primaryOffset.SetBounds(primaryFace.GetUVBounds());
                    secondaryOffset.SetBounds(secondaryFace.GetUVBounds());
                    ICurve[] spines = primaryOffset.Intersect(primaryFace.GetUVBounds(), secondaryOffset, secondaryFace.GetUVBounds());
                    if (spines == null || spines.Length == 0) return PlaneLinearLocalFail("convex cut no offset intersection", ref context);
                    // Of several intersection curves, the one whose midpoint is nearest the edge.
                    ICurve spine = spines.OrderBy(curve => edge.Curve3D.DistanceTo(curve.PointAt(0.5))).First();
                    GeoPoint center = spine.PointAt(spine.PositionOf(middle));
                    // The centre is the spine point nearest the edge midpoint, moved along the
                    // edge into the midpoint's cross-section plane.
                    center = center - ((center - middle) * direction) * direction;
                    // a convex edge has its fillet centre inside the solid
                    if (!context.sourceShell.Contains(center)) return PlaneLinearLocalFail("convex cut edge is not convex", ref context);
                    GeoPoint primaryContact = primaryFace.Surface.PointAt(primaryFace.Surface.PositionOf(center));
                    GeoPoint secondaryContact = secondaryFace.Surface.PointAt(secondaryFace.Surface.PositionOf(center));
                    GeoVector primaryNormal = primaryContact - center, secondaryNormal = secondaryContact - center, cornerNormal = middle - center;
                    // Both contacts must lie within 1% of one radius from the centre, and the
                    // centre must not coincide with the midpoint.
                    if (Math.Abs(primaryNormal.Length - filletRadius) > filletRadius * 0.01 || Math.Abs(secondaryNormal.Length - filletRadius) > filletRadius * 0.01 || cornerNormal.IsNullVector())
                        return PlaneLinearLocalFail("convex cut contacts off the radius", ref context);
                    primaryNormal.Norm();
                    secondaryNormal.Norm();
                    cornerNormal.Norm();
                    GeoVector across = secondaryNormal - (secondaryNormal * primaryNormal) * primaryNormal;
                    if (across.Length <= 1e-9) return PlaneLinearLocalFail("convex cut supports are tangent", ref context);
                    Ellipse arc = Ellipse.Construct();
                    // The arc starts at the primary contact and sweeps the angle between the two
                    // contact normals toward the secondary contact.
                    arc.SetArcPlaneCenterRadiusAngles(new Plane(center, primaryNormal, across.Normalized), center, filletRadius,
                        0.0, Math.Acos(Math.Max(-1.0, Math.Min(1.0, primaryNormal * secondaryNormal))));
                    // The profile's corners are pushed outward: one radius past each contact along
                    // its normal, and two radii from the edge midpoint away from the centre.
                    GeoPoint secondaryOut = secondaryContact + filletRadius * secondaryNormal;
                    GeoPoint cornerOut = middle + 2.0 * filletRadius * cornerNormal;
                    GeoPoint primaryOut = primaryContact + filletRadius * primaryNormal;
                    // Closed path: the arc, out to the secondary point, to the corner point, to
                    // the primary point, and back to the arc's start.
                    Path profile = Path.FromSegments(new ICurve[] { arc, Line.TwoPoints(arc.EndPoint, secondaryOut), Line.TwoPoints(secondaryOut, cornerOut),
                        Line.TwoPoints(cornerOut, primaryOut), Line.TwoPoints(primaryOut, arc.StartPoint) }, true);
                    if (profile == null) return PlaneLinearLocalFail("convex cut profile failed", ref context);
                    // the prism reaches beyond both ends of the edge
                    double margin = Math.Max(filletRadius * 1.25, Precision.eps * 1000.0);
                    // Example: edge length 10 and radius 2 give margin 2.5. The profile moves 7.5
                    // back from the midpoint plane and is extruded 15, covering 2.5 beyond each
                    // end.
                    profile.Modify(ModOp.Translate(-((middle - p0).Length + margin) * direction));
                    Face profileFace = Make3D.MakeFace(profile, null);
                    Solid prism = profileFace == null ? null : Make3D.MakePrism(profileFace, ((p1 - p0).Length + 2.0 * margin) * direction);
                    // The prism must consist of exactly one shell.
                    if (prism == null || prism.Shells.Length != 1) return PlaneLinearLocalFail("convex cut prism failed", ref context);
                    // The prism is subtracted from the source shell; the two support faces are
                    // handed along with it.
                    Shell result = DifferenceConvexFilletCutWedge(context.sourceShell, prism.Shells[0], primaryFace, secondaryFace);
                    if (result == null) return PlaneLinearLocalFail("convex cut difference failed", ref context);
                    return result;
                }
                catch (Exception ex)
                {
                    // Any exception becomes a traced failure with its type name and message.
                    return PlaneLinearLocalFail("convex cut exception " + ex.GetType().Name + ": " + ex.Message, ref context);
                }
            }
        }

        partial class SectionBorderScope
        {
            public yb gjx;

            public Edge section;
        }

        partial class ClosedFaceSewingScope
        {
            internal double SampledDistanceToCurve(ICurve curve3D, GeoPoint p1, ref CoarsePointCache coarsePoints)
            {
                // Distance of the point from the curve: the nearest of 33 cached samples brackets the foot point,
                // which is then refined by golden-section search.
                const int samples = 32;
                // Samples are cached per curve in coarsePoints, so repeated queries on the same
                // curve skip the 33 evaluations.
                if (!coarsePoints.coarsePoints.TryGetValue(curve3D, out GeoPoint[] points))
                {
                    points = new GeoPoint[samples + 1];
                    for (int i = 0; i <= samples; ++i) points[i] = curve3D.PointAt(i / (double)samples);
                    coarsePoints.coarsePoints[curve3D] = points;
                }
                int nearest = 0;
                for (int i = 1; i <= samples; ++i)
                    if ((points[i] | p1) < (points[nearest] | p1)) nearest = i;
                // The bracket is the interval between the neighbouring samples, clamped at the
                // ends. Example: nearest 0 gives [0, 1/32].
                double low = Math.Max(0, nearest - 1) / (double)samples;
                double high = Math.Min(samples, nearest + 1) / (double)samples;
                // The golden ratio conjugate, about 0.618.
                double ratio = (Math.Sqrt(5.0) - 1.0) / 2.0;
                // Forty iterations shrink the bracket by 0.618^40, about 4.4e-9 of its starting
                // width of 1/16.
                for (int iteration = 0; iteration < 40; ++iteration)
                {
                    double first = high - ratio * (high - low);
                    double second = low + ratio * (high - low);
                    if ((curve3D.PointAt(first) | p1) <= (curve3D.PointAt(second) | p1)) high = second;
                    else low = first;
                }
                // The nearest sample is kept as a fallback when the search ends farther away.
                return Math.Min(points[nearest] | p1, curve3D.PointAt((low + high) / 2.0) | p1);
            }
        }

        partial class kh
        {
            internal double SampledSurfaceDistance(ICurve curve3D, ISurface surface)
            {
                // The largest distance of nine samples of the curve from the surface.
                if (curve3D == null || surface == null) return double.MaxValue;
                double maximum = 0.0;
                for (int i = 0; i <= 8; ++i)
                {
                    double distance = surface.GetDistance(curve3D.PointAt(i / 8.0));
                    // A non-finite sample distance returns double.MaxValue at once.
                    if (!double.IsFinite(distance)) return double.MaxValue;
                    maximum = Math.Max(maximum, distance);
                }
                return maximum;
            }

            internal bool TryChainOpenEdges(IEnumerable<Edge> openEdges, double boundaryAcceptance, out List<Edge> orderedOpenEdges)
            {
                // The open edges are chained end to end, each time by the nearest free end, and the chain must close.
                orderedOpenEdges = null;
                List<Edge> remaining = openEdges?.Where(e => e?.Curve3D != null && e.Vertex1 != null && e.Vertex2 != null).ToList();
                // There must be at least one open edge, and every open edge must have a curve and
                // both vertices.
                if (remaining == null || remaining.Count == 0 || remaining.Count != openEdges.Count()) return false;
                List<Edge> ordered = new List<Edge> { remaining[0] };
                // The chain starts with the first edge as given, running from its Vertex1 to its
                // Vertex2.
                GeoPoint start = remaining[0].Vertex1.Position;
                GeoPoint end = remaining[0].Vertex2.Position;
                remaining.RemoveAt(0);
                while (remaining.Count > 0)
                {
                    int best = -1;
                    bool bestReversed = false;
                    double bestDistance = double.MaxValue;
                    for (int i = 0; i < remaining.Count; ++i)
                    {
                        // Only the chain's free end grows. The start stays fixed for the final
                        // closure check.
                        double forward = remaining[i].Vertex1.Position | end;
                        double backward = remaining[i].Vertex2.Position | end;
                        if (Math.Min(forward, backward) < bestDistance)
                        {
                            bestDistance = Math.Min(forward, backward);
                            best = i;
                            bestReversed = backward < forward;
                        }
                    }
                    // The nearest free end must lie within boundaryAcceptance; otherwise chaining
                    // fails.
                    if (bestDistance > boundaryAcceptance) return false;
                    // An edge taken in reverse continues from its Vertex1. The output list does
                    // not record which edges were reversed.
                    end = bestReversed ? remaining[best].Vertex1.Position : remaining[best].Vertex2.Position;
                    ordered.Add(remaining[best]);
                    remaining.RemoveAt(best);
                }
                // Closure: the last free end must return to within boundaryAcceptance of the
                // start. Example: the three edges of a triangle join at shared points and close.
                if ((start | end) > boundaryAcceptance) return false;
                orderedOpenEdges = ordered;
                return true;
            }
        }

        partial class FilletEndpointScope
        {
            internal bool ParameterPointsJoin(Face endFace, GeoPoint2D endPoint, GeoPoint2D startPoint, double acceptedTol)
            {
                // The two parameter points join when they coincide in 2D or their surface points lie within the tolerance.
                if ((endPoint | startPoint) <= acceptedTol) return true;
                try
                {
                    // Then the surface points are compared. A missing face or surface gives false,
                    // and an exception is turned into false.
                    return endFace?.Surface != null && (endFace.Surface.PointAt(endPoint) | endFace.Surface.PointAt(startPoint)) <= acceptedTol;
                }
                catch
                {
                    return false;
                }
            }

            internal bool SegmentFollowsBoundaryEdge(Face endFace, IxviToGeneralTangentSegment segment, Edge commonBoundaryEdge)
            {
                // The loop segment is the boundary edge itself, or runs between its ends through its curve.
                if (segment?.Edge == null || commonBoundaryEdge?.Curve3D == null) return false;
                if (ReferenceEquals(segment.Edge, commonBoundaryEdge)) return true;
                // Example: localPrecision 1e-6 gives max(1e-4, 1000·Precision.eps).
                double tolerance = Math.Max(localPrecision * 100.0, Precision.eps * 1000.0);
                GeoPoint first = commonBoundaryEdge.Curve3D.StartPoint, last = commonBoundaryEdge.Curve3D.EndPoint;
                // The segment's ends must match the boundary curve's ends, in either direction.
                bool endsMatch = Math.Max(segment.StartPoint | first, segment.EndPoint | last) <= tolerance
                    || Math.Max(segment.StartPoint | last, segment.EndPoint | first) <= tolerance;
                // The midpoint of the segment's edge curve must also lie on the boundary curve
                // within the tolerance.
                return endsMatch && segment.Edge.Curve3D != null && commonBoundaryEdge.Curve3D.DistanceTo(segment.Edge.Curve3D.PointAt(0.5)) <= tolerance;
            }

            public List<IxviToAdaptiveFilletSection> edgeSections;

            public Face endFace0;

            public Face endFace1;

            public bool exactSweptFillet;

            public Face fullFillet;

            public PlaneLinearExtendedScope extendedScope;

            /// <summary>
            /// Drives SegmentFollowsBoundaryEdge's tolerance, at 100 times this value.
            /// </summary>
            public double localPrecision;

            public ICurve selectedCurve;
        }

    }
}
