/*
 * Members of four nested worker classes of BRepOperation. Many methods forward to helpers, usually
 * through a scope object that CoonsScope, TruncationScope, UnionScope or SewingScope builds afresh
 * from the owning state's fields on each call; the rest do geometric work directly.
 * FilletStripesState samples fillet boundaries against surfaces, builds exact support edges that
 * replace provisional ones (fyq) and rebuilds a concave plane-cylinder edge locally (fys). It also
 * finds joint planes and live-edge contacts, and builds and commits an eight-edge Coons corner
 * patch (gbm). StripeAssemblyScope holds assembly flags, registries and tolerances, classifies
 * rails by the marks on their curves and removes retired rails from its registries.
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
        partial class FilletStripesState
        {
            internal bool IsConstantUBoundaryOnSurface(double u0, ISurface surface, ref RollingFilletBoundaryContext context)
            {
                // The constant-u boundary of the rolling-ball fillet lies on the surface when nine samples from v0 to
                // v1 are within a radius-relative tolerance of it.
                double tolerance = Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-6);
                // Nine samples are taken, since i/8 runs 0, 0.125, …, 1, so both v0 and v1 are
                // included; with v0 = 0 and v1 = 2 the tested v values are 0, 0.25, …, 2. The
                // tolerance grows with the radius: radius 5 gives 5e-6 unless eps·100 is larger.
                for (int i = 0; i <= 8; i++)
                {
                    // Each sample is a point of the rolling surface at the fixed u0, and its
                    // distance is measured from that 3D point to the other surface; v1 below v0
                    // just walks the samples backwards.
                    double distance = surface.GetDistance(context.rolling.PointAt(new GeoPoint2D(u0, context.v0 + (context.v1 - context.v0) * i / 8.0)));
                    // Written as !(distance <= tolerance) so that a NaN distance also fails, which
                    // a plain distance > tolerance test would let through.
                    if (!(distance <= tolerance)) return false;
                }
                return true;
            }

            internal bool cwe(ICurve2D uStart, ICurve2D uEnd, out double uScore, out bool uPrimaryFirst, ref RollingFilletBoundaryContext context)
            {
                // Both assignments of the two opposite boundaries to the primary and secondary face are scored by the
                // summed largest sample distances; the better one is found when it lies within twice the tolerance.
                Face fillet = context.fillet;
                // Largest of nine sample distances: the boundary pcurve is read at parameters 0 to
                // 1 in steps of 1/8, mapped through the fillet surface to 3D and measured against
                // the given surface.
                double Deviation(ICurve2D boundary, ISurface surface)
                {
                    double maximum = 0.0;
                    for (int i = 0; i <= 8; i++) maximum = Math.Max(maximum, surface.GetDistance(fillet.Surface.PointAt(boundary.PointAt(i / 8.0))));
                    // Math.Max carries a NaN sample through to the end, so a NaN or infinite
                    // maximum is turned into double.MaxValue; that assignment then loses every
                    // comparison below instead of making them all false.
                    return double.IsFinite(maximum) ? maximum : double.MaxValue;
                }
                double direct = Deviation(uStart, context.primaryFace.Surface) + Deviation(uEnd, context.secondaryFace.Surface);
                double swapped = Deviation(uStart, context.secondaryFace.Surface) + Deviation(uEnd, context.primaryFace.Surface);
                // Ties go to the direct assignment. Example: direct = 1e-6 and swapped = 3.0 give
                // uPrimaryFirst = true and uScore = 1e-6; both out values are set before the
                // tolerance test, so they hold even when the method returns false.
                uPrimaryFirst = direct <= swapped;
                uScore = Math.Min(direct, swapped);
                // The limit is twice the per-boundary tolerance used in
                // IsConstantUBoundaryOnSurface, because the score adds two deviations.
                return uScore <= 2.0 * Math.Max(Precision.eps * 100.0, Math.Abs(radius) * 1e-6);
            }

            internal bool cxc(string inputReason, string reason)
            {
                return RepairReducesAllFailures(inputReason, reason);
            }

            internal bool cxe(IEnumerable<ICurve> roundEdgesConstructionRails, ICurve curve)
            {
                // A null rail sequence gives false. A List<ICurve> is passed on as it is; any
                // other sequence is first copied into a new list by ToList.
                return roundEdgesConstructionRails != null && ContainsCurveReference(roundEdgesConstructionRails as List<ICurve> ?? roundEdgesConstructionRails.ToList(), curve);
            }

            internal BoundingRect cxg(ISurface surface, BoundingRect p1, double localSurfaceRadius)
            {
                return InflateUvBoundsByWorldDistance(surface, p1, localSurfaceRadius);
            }

            internal GeoPoint2D cxl(GeoPoint2D p0, GeoPoint2D startPoint)
            {
                return AlignPeriodicU(p0, startPoint);
            }

            internal ICurve2D cxo(Edge movingRail, Face linkSupport)
            {
                return RailPCurveOnSupport(movingRail, linkSupport);
            }

            internal bool cxq(double contactPosition, out GeoPoint contactPoint, out GeoPoint2D contactUv, out double contactLineResidual, out double contactSupportResidual, ref CommonFaceExtensionState cornerState, ref StripeCrossingState stripeState)
            {
                return TryEvaluateStripeSupportResidual(contactPosition, out contactPoint, out contactUv, out contactLineResidual, out contactSupportResidual, ref cornerState, ref stripeState);
            }

            internal bool cxr(out double intersectionPosition, out GeoPoint mixedIntersectionPoint, out GeoPoint2D mixedIntersectionUv, out double mixedLineResidual, out double mixedSupportResidual, ref CommonFaceExtensionState cornerState, ref StripeCrossingState stripeState)
            {
                return TryFindRailCrossing(out intersectionPosition, out mixedIntersectionPoint, out mixedIntersectionUv, out mixedLineResidual, out mixedSupportResidual, ref cornerState, ref stripeState);
            }

            internal double cxt(Edge sectionEdge1)
            {
                // A fresh scope is built from currentSection on each call; whatever
                // SectionDistance assigns to the scope's own fields is not written back to this
                // state.
                CurrentSectionScope scope = new CurrentSectionScope { currentSection = currentSection };
                return SectionDistance(sectionEdge1, ref scope);
            }

            internal double cxu(Edge sectionEdge1)
            {
                // CoonsScope copies boundaryTolerance, exactJointCurve, newFace and oldFace into a
                // new scope on every call, so each Coons forward below sees the current field
                // values, and assignments made to the scope's own fields end with the call.
                CoonsJointScope scope = CoonsScope();
                return JointCurveDistance(sectionEdge1, ref scope);
            }

            internal bool cxv(Edge rail1, out GeoPoint originalJointStart, out GeoPoint originalJointEnd)
            {
                CoonsJointScope scope = CoonsScope();
                return TryOrderRailEndpoints(rail1, out originalJointStart, out originalJointEnd, ref scope);
            }

            internal ICurve cxw(ICurve curve3D, GeoPoint originalJointEnd, GeoPoint originalRail2End)
            {
                CoonsJointScope scope = CoonsScope();
                return OrientCurveBetween(curve3D, originalJointEnd, originalRail2End, ref scope);
            }

            internal Edge cxx(GeoPoint originalJointEnd, GeoPoint originalRail2End)
            {
                CoonsJointScope scope = CoonsScope();
                return FindProvisionalEdge(originalJointEnd, originalRail2End, ref scope);
            }

            internal bool cxy(Edge otherSectionEdge, Edge newJointBottom)
            {
                CoonsJointScope scope = CoonsScope();
                return OrientationDiffers(otherSectionEdge, newJointBottom, ref scope);
            }

            internal bool cxz(Edge otherSectionEdge, Edge newJointBottom)
            {
                CoonsJointScope scope = CoonsScope();
                return TryReplaceProvisionalEdge(otherSectionEdge, newJointBottom, ref scope);
            }

            internal void cyd(IxviToFilletStripeData firstStripe, Edge firstJoint, Edge firstStripeBoundaryEdge)
            {
                ReplaceStripeSection(firstStripe, firstJoint, firstStripeBoundaryEdge);
            }

            /// <summary>
            /// gbm calls this to get the bottom and top sides of its corner patch from the two
            /// joint curves and their contact pairs; a null result there stops the patch before
            /// anything is changed.
            /// </summary>
            internal ICurve cye(ICurve firstJointCurve, GeoPoint p1, GeoPoint p2)
            {
                return CloneOriented(firstJointCurve, p1, p2);
            }

            internal bool cyf(Face firstSupport, GeoPoint bottomFirst, GeoPoint topFirst, out ICurve2D firstConnectorPCurve, out ICurve firstConnector, ref CornerPatchContext context)
            {
                return TryCreateSupportLine(firstSupport, bottomFirst, topFirst, out firstConnectorPCurve, out firstConnector, ref context);
            }

            /// <summary>
            /// gbm uses this to find each section and connector edge of its patch by the edge's two
            /// end points.
            /// </summary>
            internal Edge cyg(Face completedPatch, GeoPoint bottomFirst, GeoPoint bottomSecond, ref CornerPatchContext corner)
            {
                return FindEdgeByEndpoints(completedPatch, bottomFirst, bottomSecond, ref corner);
            }

            internal Edge cyh(Face support, Edge exact, ref CornerPatchContext context)
            {
                return FindMatchingEdge(support, exact, ref context);
            }

            /// <summary>
            /// gbm also calls this with the old and exact edges swapped, to put the old joint back
            /// when the second stripe's replacement fails.
            /// </summary>
            internal bool cyi(Face stripeFace, Edge firstJoint, Edge firstStripeBoundaryEdge, ref CornerPatchContext corner)
            {
                return ReplaceWithExactEdge(stripeFace, firstJoint, firstStripeBoundaryEdge, ref corner);
            }

            internal string cyk(GeoPoint firstExactLiveContact)
            {
                return FormatPoint(firstExactLiveContact);
            }

            internal string cyl(ICurve2D p0)
            {
                return FormatPCurve(p0);
            }

            internal string cym(Edge p0)
            {
                return DescribeEdge(p0);
            }

            internal double cyn(ICurve first, ICurve second)
            {
                return JoinTangentCosine(first, second);
            }

            internal bool cyo(Face p0, GeoPoint p1, Edge composedFirstEdge, Face p3, GeoPoint p4, Edge composedSecondEdge, Edge p6, double firstLiveParameter, GeoPoint p8, double secondLiveParameter, GeoPoint p10, out ICurve2D p11, out ICurve firstConnectorCurve, out ICurve2D p13, out ICurve secondConnectorCurve, ref CornerPatchContext corner)
            {
                return TryCreateTangentBlendCurves(p0, p1, composedFirstEdge, p3, p4, composedSecondEdge, p6, firstLiveParameter, p8, secondLiveParameter, p10, out p11, out firstConnectorCurve, out p13, out secondConnectorCurve, ref corner);
            }

            internal bool cyy(Face middleFace, Edge middleFirstLiveEdge, Edge firstPatchLiveEdge, ref CornerPatchContext context)
            {
                return ReplaceWithSharedEdge(middleFace, middleFirstLiveEdge, firstPatchLiveEdge, ref context);
            }

            internal double dar(GeoPoint position, ref SectionTrimState trimState)
            {
                return DistanceToEdge(trimState.oldSection, position);
            }

            public Func<(Edge, RalveLin.Vertex), bool> fyi;

            /// <summary>
            /// fys hands this method to the local rebuild candidate as its trace delegate, and gbm
            /// logs the committed patch through it.
            /// </summary>
            internal void WriteTrace(string message)
            {
                Trace(message);
            }

            /// <summary>
            /// The short overload never keeps the patch boundary and has no authoritative curve, so
            /// the exact edge runs along supportPCurve on the support when one is given, and along
            /// the provisional curve's clone otherwise.
            /// </summary>
            internal bool fyq(Edge provisional, Face generated, Face support, ICurve2D supportPCurve, double tolerance, out Edge exact, out string failure)
            {
                return fyq(provisional, generated, support, supportPCurve, tolerance, out exact, out failure, false, null);
            }

            internal bool fyq(Edge edge, Face sphericalFillet, Face cylinderFace, ICurve2D cylinderPCurve, double tolerance, out Edge nativeRail, out string replacementReason, bool preservePatchBoundary, ICurve authoritativeBoundary3D)
            {
                // The exact edge runs where the provisional one does, between its vertices, and lies on the support:
                // its curve is the authoritative boundary if given, else the provisional's own curve (kept patch
                // boundary) or the support's curve along the pcurve. It carries the support side only; the generated
                // face takes it over by replacing the provisional edge.
                nativeRail = null;
                replacementReason = null;
                // Missing curve, vertex or surface ends the call at once with nativeRail null and
                // a reason; cylinderPCurve may be null because a pcurve is projected below when it
                // is.
                if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null || sphericalFillet?.Surface == null || cylinderFace?.Surface == null)
                {
                    replacementReason = "exact edge input incomplete";
                    return false;
                }
                try
                {
                    // Precedence: a given authoritative curve wins; otherwise
                    // preservePatchBoundary or a missing pcurve selects the provisional curve, and
                    // only when neither holds is a SurfaceCurve built on the support along the
                    // pcurve.
                    ICurve curve = authoritativeBoundary3D?.Clone() ?? (preservePatchBoundary || cylinderPCurve == null ? edge.Curve3D.Clone() : new SurfaceCurve(cylinderFace.Surface, cylinderPCurve.Clone()));
                    // Orients the curve from Vertex1 to Vertex2 by comparing the crossed pairing
                    // (start to Vertex2, end to Vertex1) with the straight one. Example: a curve
                    // running from Vertex2 to Vertex1 on an edge of length 10 has crossed sum 0
                    // and straight sum 20, so it is reversed.
                    if ((curve.StartPoint | edge.Vertex2.Position) + (curve.EndPoint | edge.Vertex1.Position) < (curve.StartPoint | edge.Vertex1.Position) + (curve.EndPoint | edge.Vertex2.Position)) curve.Reverse();
                    // The residual starts at the worse of the two end gaps and then takes seven
                    // interior samples at 1/8 … 7/8 of the new curve, each measured as its
                    // distance to the provisional curve.
                    double residual = Math.Max(curve.StartPoint | edge.Vertex1.Position, curve.EndPoint | edge.Vertex2.Position);
                    for (int i = 1; i < 8; i++) residual = Math.Max(residual, edge.Curve3D.DistanceTo(curve.PointAt(i / 8.0)));
                    // The negated test also rejects a NaN residual; the G17 format in the reason
                    // keeps every significant digit of the residual.
                    if (!(residual <= tolerance))
                    {
                        replacementReason = "exact edge deviates from provisional residual=" + residual.ToString("G17");
                        return false;
                    }
                    IxviToUnmarkConstructionOnlyRail(curve);
                    IxviToUnmarkCalculationRail(curve);
                    // A supplied pcurve is used directly; only without one is the curve projected
                    // onto the support, and AdjustPeriodic then shifts that projection into the
                    // period of the support face's area extent.
                    ICurve2D onSupport = cylinderPCurve?.Clone();
                    if (onSupport == null)
                    {
                        onSupport = cylinderFace.Surface.GetProjectedCurve(curve, 0.0);
                        if (onSupport == null)
                        {
                            replacementReason = "support pcurve construction failed";
                            return false;
                        }
                        SurfaceHelper.AdjustPeriodic(cylinderFace.Surface, cylinderFace.Area.GetExtent(), onSupport);
                    }
                    // The pcurve is stored in the direction of the 3D curve.
                    GeoPoint supportStart = cylinderFace.Surface.PointAt(onSupport.StartPoint);
                    // The pcurve's start is mapped to 3D and compared with both curve ends; the
                    // pcurve is reversed when its start lies nearer the curve's end point.
                    if ((supportStart | curve.EndPoint) < (supportStart | curve.StartPoint)) onSupport.Reverse();
                    nativeRail = new Edge(cylinderFace, curve, cylinderFace, onSupport, true);
                    // The exact edge reuses the provisional edge's two vertices, so its ends meet
                    // the existing topology; with the orientation step above, its curve runs from
                    // Vertex1 to Vertex2.
                    nativeRail.SetVertices(edge.Vertex1, edge.Vertex2);
                    return true;
                }
                catch (Exception ex)
                {
                    // Any exception becomes a false return whose reason names the exception type
                    // and message; nativeRail is cleared again because SetVertices can throw after
                    // the edge was already assigned.
                    replacementReason = "exact edge construction threw " + ex.GetType().Name + ": " + ex.Message;
                    nativeRail = null;
                    return false;
                }
            }

            internal bool fyr(Face primaryFace, Face secondaryFace, ICurve trimmed, double filletRadius, out Ellipse arc, object p5, object p6)
            {
                // A new RoundEdgesState is made for each call, and p5 and p6 are passed along
                // unchanged.
                return new RoundEdgesState().TryMakeSupportBasedSection(primaryFace, secondaryFace, trimmed, filletRadius, out arc, p5, p6);
            }

            internal Shell fys(Shell sourceShell, Edge edgeToRound, ICurve bestArc, double filletRadius)
            {
                // the exact local rebuild of the concave plane-cylinder edge: both faces lose the strip between the edge
                // and the tangent line of the section arc (which starts on the primary face), the end faces gain the
                // section, the fillet is the arc swept along the edge; the faces are joined keeping the shared edges of
                // the unchanged faces first, sewn by tolerance second, and each result is validated
                LocalRebuildCheckState state = new LocalRebuildCheckState
                {
                    p0 = edgeToRound.Vertex1.Position, p1 = edgeToRound.Vertex2.Position, selectedLine = edgeToRound.Curve3D,
                    localPrecision = Math.Max(filletRadius * 1e-5, Precision.eps * 1000.0), sourceVolume = Math.Abs(sourceShell.Volume(Precision.eps))
                };
                // Example: a source volume of 1000 gives 1e-7 unless eps·10000 is larger. The
                // local precision above follows the radius the same way: radius 2 gives 2e-5
                // unless eps·1000 is larger.
                state.volumeTolerance = Math.Max(state.sourceVolume * 1E-10, Precision.eps * 10000.0);
                GeoVector extrusion = state.p1 - state.p0;
                // The section arc at Vertex2 is the Vertex1 arc moved by the chord from p0 to p1,
                // so it matches the far end only when the edge runs straight along that chord.
                ICurve arcAtEnd = bestArc.CloneModified(ModOp.Translate(extrusion));
                Face primary = edgeToRound.PrimaryFace, secondary = edgeToRound.SecondaryFace;
                Dictionary<Face, List<SimpleShape>> cuts = new Dictionary<Face, List<SimpleShape>>();
                List<Face> additive = new List<Face>();
                foreach (Face side in new[] { primary, secondary })
                {
                    // The section arc starts on the primary face and ends on the secondary one, so
                    // each face takes its own tangent point as the far side of its strip.
                    GeoPoint tangent0 = side == primary ? bestArc.StartPoint : bestArc.EndPoint;
                    // The strip outline has four pieces: the selected edge, a line from p1 to the
                    // tangent point at the far end, the tangent line back along the edge, and a
                    // line from the tangent point to p0; the region is cut from the face as a
                    // projected shape.
                    SimpleShape strip = MakeProjectedCutShape(side, state.selectedLine, Line.TwoPoints(state.p1, tangent0 + extrusion),
                        Line.TwoPoints(tangent0, tangent0 + extrusion), Line.TwoPoints(tangent0, state.p0));
                    if (strip == null) return RejectAdditive("exact local strip cut failed");
                    AddCutShape(cuts, side, strip);
                }
                for (int end = 0; end < 2; end++)
                {
                    Vertex vertex = end == 0 ? edgeToRound.Vertex1 : edgeToRound.Vertex2;
                    ICurve arc = end == 0 ? bestArc : arcAtEnd;
                    // The end face is the first face at the vertex, other than the edge's two
                    // faces, on which the arc lies within localPrecision; when none is found, the
                    // section is null and the rebuild is rejected.
                    Face endFace = vertex.Faces.FirstOrDefault(f => f != primary && f != secondary && CurveSurfaceResidual(arc, f.Surface) <= state.localPrecision);
                    // The section is the region bounded by the line from the vertex to the arc's
                    // start, the arc itself, and the line from the arc's end back to the vertex.
                    SimpleShape section = endFace == null ? null : MakeProjectedCutShape(endFace, Line.TwoPoints(vertex.Position, arc.StartPoint), arc, Line.TwoPoints(arc.EndPoint, vertex.Position));
                    if (section == null) return RejectAdditive("exact local end section " + end + " failed");
                    AddCutShape(cuts, endFace, section);
                    // Both ends may find the same face; the check keeps it once in the additive
                    // list while both sections are still added to its cuts.
                    if (!additive.Contains(endFace)) additive.Add(endFace);
                    if (end == 0) state.endFace0 = endFace; else state.endFace1 = endFace;
                }
                IxviToPlanePlaneLocalFilletCandidate candidate = new IxviToPlanePlaneLocalFilletCandidate
                {
                    toRound = sourceShell, edge = edgeToRound, radius = filletRadius, precision = state.localPrecision, trace = WriteTrace,
                    p0 = state.p0, p1 = state.p1, sectionArc = bestArc, sectionArcAtEnd = arcAtEnd, originalFaces = sourceShell.Faces,
                    cutsByFace = cuts, additiveEndFaces = additive, startEndFace = state.endFace0, finishEndFace = state.endFace1
                };
                // The replace variant, which keeps the shared edges of unchanged faces, is tried
                // first and the sew variant second; the first result that passes validation is
                // returned, and null when neither passes.
                foreach (bool preserve in new[] { true, false })
                {
                    Shell rebuilt = ValidateLocalRebuild(IxviToBuildLocalPlanePlaneReplaceMergeShell(preserve, ref candidate), preserve ? "replace" : "sew", ref state);
                    if (rebuilt != null) return rebuilt;
                }
                return null;
            }

            internal void fzr(Edge provisional)
            {
                IxviToDeleteCalculationEdge(provisional);
            }

            internal void fzs(ICurve curve3D, string p1)
            {
                RetireConstructionRail(curve3D, p1);
            }

            internal bool fzu(Edge provisional, Edge boundary, IEnumerable<Face> p2, string p3)
            {
                return IxviToAssertCalculationEdgeDeleted(provisional, boundary, p2, p3);
            }

            internal bool fzv(Face f, out ICurve type)
            {
                return TryFindHelperCurve(f, out type);
            }

            internal bool gai(Edge sourceEdge, Vertex jointVertex, out Plane endpointPlane)
            {
                // The plane in which the rounded edge meets the next selected edge at a smooth joint (fzx): fitted
                // through the boundaries of both source faces towards their neighbours, which must be planar and
                // perpendicular to the edge, each face meeting its neighbour tangentially at the vertex.
                endpointPlane = Plane.XYPlane;
                // The next selected edge is the first entry of edges, other than the source, that
                // has the joint vertex as an end; the fzx test must hold as well.
                Edge next = edges.FirstOrDefault(e => e != sourceEdge && (e.Vertex1 == jointVertex || e.Vertex2 == jointVertex));
                if (next == null || sourceEdge?.Curve3D == null || !fzx(sourceEdge, jointVertex)) return false;
                Face[] sourceFaces = new[] { sourceEdge.PrimaryFace, sourceEdge.SecondaryFace };
                Face[] nextFaces = new[] { next.PrimaryFace, next.SecondaryFace };
                // A null source face, or a face shared with the next edge, rejects the joint, so
                // the two edges must not bound a common face.
                if (sourceFaces.Any(f => f == null || nextFaces.Contains(f))) return false;
                // The edge direction is taken at the joint end: parameter 0 when the joint is
                // Vertex1, parameter 1 otherwise.
                GeoVector direction = sourceEdge.Curve3D.DirectionAt(sourceEdge.Vertex1 == jointVertex ? 0.0 : 1.0);
                if (direction.IsNullVector()) return false;
                direction.Norm();
                List<GeoPoint> points = new List<GeoPoint>();
                foreach (Face face in sourceFaces)
                {
                    // Each source face contributes its boundary edge that touches the joint vertex
                    // and also bounds a face of the next edge; the neighbour is the face on the
                    // other side of that boundary.
                    Edge boundary = face.Edges.FirstOrDefault(e => (e.Vertex1 == jointVertex || e.Vertex2 == jointVertex) && (nextFaces.Contains(e.PrimaryFace) || nextFaces.Contains(e.SecondaryFace)));
                    if (boundary?.Curve3D == null) return false;
                    Face neighbour = boundary.PrimaryFace == face ? boundary.SecondaryFace : boundary.PrimaryFace;
                    GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(jointVertex.Position));
                    GeoVector neighbourNormal = neighbour.Surface.GetNormal(neighbour.Surface.PositionOf(jointVertex.Position));
                    // Tangency at the vertex: the unit normals must have a cosine of at least
                    // 0.9999999, that is, lie within about 0.026 degrees of each other; opposite
                    // normals fail.
                    if (normal.IsNullVector() || neighbourNormal.IsNullVector() || normal.Normalized * neighbourNormal.Normalized < 0.9999999) return false;
                    // Nine points per boundary, 18 in all, go into the plane fit.
                    for (int i = 0; i <= 8; i++) points.Add(boundary.Curve3D.PointAt(i / 8.0));
                }
                endpointPlane = Plane.FromPoints(points.ToArray(), out double maxDistance, out bool isLinear);
                // The points must not be collinear and must lie within eps·10 of the fitted plane,
                // and the plane normal must be parallel to the edge direction within a cosine of
                // 0.999999 (about 0.08 degrees), in either sense. On a false return endpointPlane
                // still holds the fitted plane, not XYPlane.
                return !isLinear && maxDistance <= Precision.eps * 10.0 && Math.Abs(endpointPlane.Normal * direction) >= 0.999999;
            }

            internal bool gav(Face support, Edge source, IxviToFilletStripeData stripe, ICurve section, GeoPoint sectionStart, GeoPoint firstContact, Edge tangentRail, out IxviToFilletStripeData rebuiltStripe, out ICurve rebuiltSection, out GeoPoint rebuiltCenter, out string failure, GeoPoint? firstAnchor, GeoPoint? secondAnchor, Face terminal)
            {
                return TryRebuildTruncatedStripe(support, source, stripe, section, sectionStart, firstContact, tangentRail, out rebuiltStripe, out rebuiltSection, out rebuiltCenter, out failure, firstAnchor, secondAnchor, terminal);
            }

            internal bool gbj(IxviToFilletStripeData firstStripe, Face p1, Face p2, Edge p3, GeoPoint p4, out Edge? composedFirstEdge, out GeoPoint firstExactLiveContact, out double firstLiveParameter, out ICurve2D liveFirstContactUv, out ICurve liveFirstContact3D, out string failureLiveFirst, ref CornerPatchContext corner)
            {
                // The exact live contact: where the stripe's tangent rail on the support, continued beyond the stripe,
                // reaches the live edge while staying on the stripe surface and on the opposite support. The connector
                // is that continued rail from the stripe contact to the live contact.
                composedFirstEdge = TangentRailForSupport(firstStripe, p1);
                // The out values get their failure defaults here, so every early return leaves
                // them as Origin, NaN or null; composedFirstEdge keeps the rail found above even
                // when the method fails.
                firstExactLiveContact = GeoPoint.Origin;
                firstLiveParameter = double.NaN;
                liveFirstContactUv = null;
                liveFirstContact3D = null;
                failureLiveFirst = null;
                if (composedFirstEdge?.Curve3D == null || firstStripe.StripeFace?.Surface == null || p1?.Surface == null || p2?.Surface == null || p3?.Curve3D == null)
                {
                    failureLiveFirst = "stripe rail or live edge missing";
                    return false;
                }
                ICurve working = composedFirstEdge.Curve3D.Clone();
                // The rail is extended at both ends by twice the sum of the contact's distance to
                // the live edge and the radius. Example: distance 3 and radius 2 extend each end
                // by 10.
                double reach = 2.0 * (p3.Curve3D.DistanceTo(p4) + Math.Abs(radius));
                working.Extend(reach, reach);
                AuthoritativeRailScope railScope = new AuthoritativeRailScope { authoritativeWorkingRail = working, bestAuthoritativeWorkingParameter = double.NaN, liveEdge = p3, oppositeSupport = p2, stripe = firstStripe };
                LiveContactScope liveScope = new LiveContactScope { bestAuthoritativeScore = double.MaxValue, liveCurve3D = p3.Curve3D, uvCandidateContact = p4 };
                // The extended rail is searched by its parameter in [0,1]; each local minimum of
                // the projection gap is evaluated again to get its live-edge parameter and offered
                // as a candidate. Both scopes are locals passed by ref, so what
                // ConsiderAuthoritativeCandidate records in them is read after the loop.
                foreach (double parameter in LocalMinima(t => LiveProjectionGap(t, out _, ref railScope, ref liveScope)))
                {
                    LiveProjectionGap(parameter, out double liveParameter, ref railScope, ref liveScope);
                    ConsiderAuthoritativeCandidate(parameter, liveParameter, ref corner, ref railScope, ref liveScope);
                }
                // bestAuthoritativeWorkingParameter starts as NaN, so a value that is still not
                // finite means no candidate was accepted.
                if (!double.IsFinite(railScope.bestAuthoritativeWorkingParameter))
                {
                    failureLiveFirst = "continued stripe rail does not reach the live edge";
                    return false;
                }
                firstExactLiveContact = liveScope.refinedContact;
                firstLiveParameter = liveScope.refinedLiveParameter;
                // from is the stripe contact's parameter on the extended rail and to the accepted
                // live contact's; a difference of at most 1e-12 leaves no connector to build.
                double from = working.PositionOf(p4), to = railScope.bestAuthoritativeWorkingParameter;
                if (!double.IsFinite(from) || Math.Abs(to - from) <= 1e-12)
                {
                    failureLiveFirst = "exact live contact coincides with the stripe contact";
                    return false;
                }
                // The connector is the rail piece between the two parameters, reversed when the
                // live contact lies before the stripe contact, so it always runs from the stripe
                // contact to the live contact.
                liveFirstContact3D = TrimmedCopy(working, Math.Min(from, to), Math.Max(from, to));
                if (from > to) liveFirstContact3D.Reverse();
                liveFirstContactUv = p1.Surface.GetProjectedCurve(liveFirstContact3D, 0.0);
                if (liveFirstContactUv == null)
                {
                    failureLiveFirst = "exact live connector has no pcurve on the support";
                    liveFirstContact3D = null;
                    return false;
                }
                SurfaceHelper.AdjustPeriodic(p1.Surface, p1.Area.GetExtent(), liveFirstContactUv);
                // After AdjustPeriodic the pcurve is reversed when its end maps nearer the stripe
                // contact than its start, so it follows the 3D connector's direction.
                if ((p1.Surface.PointAt(liveFirstContactUv.StartPoint) | p4) > (p1.Surface.PointAt(liveFirstContactUv.EndPoint) | p4)) liveFirstContactUv.Reverse();
                return true;
            }

            internal bool gbl(IxviToFilletStripeData firstStripe, Face p1, Face p2, Edge p3, GeoPoint p4, out Edge composedFirstEdge, out GeoPoint firstExactLiveContact, out double firstLiveParameter, out string failureLiveFirst, ref CornerPatchContext corner)
            {
                // The parallel projection: the live-edge point nearest to the line through the stripe contact along
                // the stripe's tangent rail there.
                composedFirstEdge = TangentRailForSupport(firstStripe, p1);
                firstExactLiveContact = GeoPoint.Origin;
                firstLiveParameter = double.NaN;
                failureLiveFirst = null;
                if (composedFirstEdge?.Curve3D == null || p3?.Curve3D == null)
                {
                    failureLiveFirst = "stripe rail or live edge missing";
                    return false;
                }
                // The vector from the contact to the live edge's midpoint goes to TryRailTangent
                // along with the rail and the contact; when no tangent is found, the method fails.
                if (!TryRailTangent(composedFirstEdge, p4, p3.Curve3D.PointAt(0.5) - p4, out GeoVector direction))
                {
                    failureLiveFirst = "stripe rail has no tangent at the contact";
                    return false;
                }
                ICurve live = p3.Curve3D;
                // Length of the cross product of the offset from p4 with the direction: it ranks
                // live-edge points by their distance to the line through p4, scaled by the
                // direction's length.
                double LineDistance(double t) => ((live.PointAt(t) - p4) ^ direction).Length;
                double best = double.NaN;
                // Among the local minima within [0,1], the one with the smallest line distance is
                // kept; on a tie the first one stays.
                foreach (double parameter in LocalMinima(LineDistance))
                    if (parameter >= 0.0 && parameter <= 1.0 && (double.IsNaN(best) || LineDistance(parameter) < LineDistance(best))) best = parameter;
                // The chosen point must lie ahead of p4 along the direction by more than
                // endpointTolerance, measured by dot product and so also scaled by the direction's
                // length; a point beside or behind the contact fails, as does finding no minimum.
                if (double.IsNaN(best) || (live.PointAt(best) - p4) * direction <= corner.endpointTolerance)
                {
                    failureLiveFirst = "stripe contact does not project onto the live edge";
                    return false;
                }
                firstLiveParameter = best;
                firstExactLiveContact = live.PointAt(best);
                return true;
            }

            internal bool gbm(out Face? symmetricPatch, out string? symmetricFailure, ref CornerPatchContext corner, ref ThreePatchCompositeState state)
            {
                // One Coons patch between the two stripe sections whose sides are the composite paths of gbi (first
                // connector, live-edge piece, second connector). Each side of the unit square is cut at both live
                // contacts, giving eight edges: the sections are made exact on the stripes and the connectors on their
                // supports (as the split builder gbp does with three patches); the live-edge pieces stay as built.
                symmetricPatch = null;
                symmetricFailure = null;
                // bottom and top are the two joint curves oriented between their contact pairs; if
                // either fails, the patch stops before any stripe is touched.
                state.bottom = cye(state.firstJointCurve, state.firstContacts[0], state.firstContacts[1]);
                state.top = cye(state.secondJointCurve, state.secondContacts[0], state.secondContacts[1]);
                if (state.bottom == null || state.top == null)
                {
                    symmetricFailure = "stripe boundary orientation failed";
                    return false;
                }
                ICurve[] sides = new ICurve[2];
                double[] firstSplits = new double[2], secondSplits = new double[2];
                for (int i = 0; i < 2; i++)
                {
                    // Side i chains first, middle and second connector i into one path, and the
                    // two live contacts are located on that path as normalized positions.
                    sides[i] = Path.FromSegments(new[] { state.firstConnectorCurves[i], state.middleConnectorCurves[i], state.secondConnectorCurves[i] }, true);
                    firstSplits[i] = sides[i]?.PositionOf(state.firstLiveContacts[i]) ?? double.NaN;
                    secondSplits[i] = sides[i]?.PositionOf(state.secondLiveContacts[i]) ?? double.NaN;
                    // The two splits must lie strictly inside (0,1), in order, each more than 1e-8
                    // from the other and from the ends. Example: 0.3 and 0.7 pass; 0.7 and 0.3, or
                    // a split at 1.0, fail; a null path gives NaN and fails too.
                    if (!double.IsFinite(firstSplits[i]) || !double.IsFinite(secondSplits[i]) || firstSplits[i] <= 1.0e-8 || secondSplits[i] <= firstSplits[i] + 1.0e-8 || secondSplits[i] >= 1.0 - 1.0e-8)
                    {
                        symmetricFailure = "composite side split parameters are degenerate";
                        return false;
                    }
                }
                // Bottom, index-1 side at u=1, top, index-0 side at u=0, as in gbi's six-edge patch.
                CoonsBoundarySurface surface = new CoonsBoundarySurface(state.bottom, sides[1], state.top, sides[0]);
                // The eight corners go round the unit square from (0,0): along v = 0 to (1,0), up
                // the u = 1 side through both splits of side 1 to (1,1), back along v = 1 to
                // (0,1), then down the u = 0 side through the splits of side 0 in reverse order.
                GeoPoint2D[] corners = { new GeoPoint2D(0, 0), new GeoPoint2D(1, 0), new GeoPoint2D(1, firstSplits[1]), new GeoPoint2D(1, secondSplits[1]), new GeoPoint2D(1, 1), new GeoPoint2D(0, 1), new GeoPoint2D(0, secondSplits[0]), new GeoPoint2D(0, firstSplits[0]) };
                ICurve2D[] uvBorder = new ICurve2D[8];
                // Each border line joins corner i to corner i+1, and the modulo closes the loop
                // from corner 7 back to corner 0.
                for (int i = 0; i < 8; i++) uvBorder[i] = new Line2D(corners[i], corners[(i + 1) % 8]);
                Border border = Border.FromUnorientedList(uvBorder, true);
                state.completedPatch = border == null ? null : Face.MakeFace(surface, new SimpleShape(border));
                // A face with any edge count other than eight is rejected, because the lookups
                // below expect one edge for each border piece.
                if (state.completedPatch == null || state.completedPatch.Edges.Count() != 8)
                {
                    symmetricFailure = "eight-boundary corner patch construction failed";
                    return false;
                }
                state.completedPatch.CopyAttributes(state.firstStripe.StripeFace);
                // Edges are identified by their end points: the two sections by their contact
                // pairs, and each connector by its contact and live contact; if any edge is not
                // found, the method stops before exact edges are made.
                Edge firstSection = cyg(state.completedPatch, state.firstContacts[0], state.firstContacts[1], ref corner);
                Edge secondSection = cyg(state.completedPatch, state.secondContacts[0], state.secondContacts[1], ref corner);
                Edge[] firstConnectors = new Edge[2], secondConnectors = new Edge[2];
                for (int i = 0; i < 2; i++)
                {
                    firstConnectors[i] = cyg(state.completedPatch, state.firstContacts[i], state.firstLiveContacts[i], ref corner);
                    secondConnectors[i] = cyg(state.completedPatch, state.secondLiveContacts[i], state.secondContacts[i], ref corner);
                }
                if (firstSection == null || secondSection == null || firstConnectors.Any(edge => edge == null) || secondConnectors.Any(edge => edge == null))
                {
                    symmetricFailure = "eight corner boundaries could not be identified";
                    return false;
                }
                state.exactFailure = null;
                Edge[] exactFirst = new Edge[2], exactSecond = new Edge[2];
                // exactFailure was cleared just above, so the message belongs to this call; the
                // chain stops at the first failing boundary, in the order first section, second
                // section, first connectors, second connectors.
                if (!gbr(firstSection, state.firstStripe.StripeFace, state.firstJoint.Curve2D(state.firstStripe.StripeFace), out Edge exactFirstSection, ref corner, ref state) ||
                    !gbr(secondSection, state.secondStripe.StripeFace, state.secondJoint.Curve2D(state.secondStripe.StripeFace), out Edge exactSecondSection, ref corner, ref state) ||
                    !gbr(firstConnectors[0], state.firstSupports[0], state.firstConnectorPCurves[0], out exactFirst[0], ref corner, ref state) ||
                    !gbr(firstConnectors[1], state.firstSupports[1], state.firstConnectorPCurves[1], out exactFirst[1], ref corner, ref state) ||
                    !gbr(secondConnectors[0], state.secondSupports[0], state.secondConnectorPCurves[0], out exactSecond[0], ref corner, ref state) ||
                    !gbr(secondConnectors[1], state.secondSupports[1], state.secondConnectorPCurves[1], out exactSecond[1], ref corner, ref state))
                {
                    symmetricFailure = "exact corner boundary failed: " + state.exactFailure;
                    return false;
                }
                // The stripes take the exact sections only now; a failed second swap undoes the first.
                if (!cyi(state.firstStripe.StripeFace, state.firstJoint, exactFirstSection, ref corner))
                {
                    symmetricFailure = "first stripe section replacement failed";
                    return false;
                }
                if (!cyi(state.secondStripe.StripeFace, state.secondJoint, exactSecondSection, ref corner))
                {
                    // The first stripe face takes its old joint edge back in place of the exact
                    // one.
                    cyi(state.firstStripe.StripeFace, exactFirstSection, state.firstJoint, ref corner);
                    symmetricFailure = "second stripe section replacement failed";
                    return false;
                }
                // The stripe data, filletStripes and rawFillets change only after both swaps
                // succeed; rawFillets keeps its curve and takes the stripe face, and a source edge
                // absent from rawFillets is not added.
                cyd(state.firstStripe, state.firstJoint, exactFirstSection);
                cyd(state.secondStripe, state.secondJoint, exactSecondSection);
                filletStripes[corner.firstSourceEdge] = state.firstStripe;
                filletStripes[corner.secondSourceEdge] = state.secondStripe;
                if (rawFillets.TryGetValue(corner.firstSourceEdge, out Tuple<ICurve, Face> firstRaw)) rawFillets[corner.firstSourceEdge] = new Tuple<ICurve, Face>(firstRaw.Item1, state.firstStripe.StripeFace);
                if (rawFillets.TryGetValue(corner.secondSourceEdge, out Tuple<ICurve, Face> secondRaw)) rawFillets[corner.secondSourceEdge] = new Tuple<ICurve, Face>(secondRaw.Item1, state.secondStripe.StripeFace);
                for (int i = 0; i < 2; i++)
                {
                    // Each exact connector is registered as a tangential intersection between its
                    // support face and the new patch.
                    tangentialIntersectionEdges[exactFirst[i]] = new Tuple<Face, Face>(state.firstSupports[i], state.completedPatch);
                    tangentialIntersectionEdges[exactSecond[i]] = new Tuple<Face, Face>(state.secondSupports[i], state.completedPatch);
                }
                symmetricPatch = state.completedPatch;
                WriteTrace("more-three symmetric eight-edge corner committed patch=" + symmetricPatch.GetHashCode() + " edges=" + symmetricPatch.AllEdges.Length);
                return true;
            }

            internal bool gcz(Edge source, GeoPoint top, GeoVector selectedWallShift, out Face supportFace, out GeoPoint basePoint, ref CollapsedToleranceScope scope)
            {
                return TryFindCollapsedWallContact(source, top, selectedWallShift, out supportFace, out basePoint, ref scope);
            }

            internal GeoPoint2D ggt(GeoPoint exactAnchorContact)
            {
                // Each truncation forward builds a new TruncatedStripeScope from the current
                // fields; assignments the scope makes to its own fields end with the call, except
                // where ghb copies exactRailFailure back.
                return TruncationScope().ggt(exactAnchorContact);
            }

            internal double ggu(ICurve2D oldRail1PCurve, GeoPoint2D jointStart)
            {
                return TruncationScope().ggu(oldRail1PCurve, jointStart);
            }

            internal bool ggv(ICurve2D oldRail2PCurve, double alongValue, out GeoPoint2D rail2Uv)
            {
                return TruncationScope().ggv(oldRail2PCurve, alongValue, out rail2Uv);
            }

            internal bool ggw(ICurve2D oldRail1PCurve, GeoPoint2D rail1Uv, out GeoPoint2D rail1Uv2, out double stored1T, out double stored1Residual)
            {
                return TruncationScope().TryProjectOnStoredRail(oldRail1PCurve, rail1Uv, out rail1Uv2, out stored1T, out stored1Residual);
            }

            internal void ggx(string p0, ICurve2D oldRail1PCurve, GeoPoint2D rail1Uv)
            {
                TruncationScope().ggx(p0, oldRail1PCurve, rail1Uv);
            }

            internal ICurve2D ggy(ICurve2D oldRail1PCurve, GeoPoint p1, GeoPoint2D rail1Uv)
            {
                return TruncationScope().ggy(oldRail1PCurve, p1, rail1Uv);
            }

            internal Edge ggz(GeoPoint anchorOnRail1, GeoPoint anchorOnRail2)
            {
                return TruncationScope().NewFaceEdgeBetween(anchorOnRail1, anchorOnRail2);
            }

            internal Edge ggz(GeoPoint startPoint, GeoPoint endPoint, Edge newJointSection)
            {
                return TruncationScope().NewFaceEdgeBetween(startPoint, endPoint, newJointSection);
            }

            internal Edge ggz(GeoPoint anchorOnRail1, GeoPoint anchorOnRail2, Edge newJointSection, Edge newOtherSection)
            {
                return TruncationScope().NewFaceEdgeBetween(anchorOnRail1, anchorOnRail2, newJointSection, newOtherSection);
            }

            internal Edge ggz(GeoPoint startPoint, GeoPoint endPoint, Edge newJointSection, Edge newOtherSection, Edge provisionalRail1)
            {
                return TruncationScope().NewFaceEdgeBetween(startPoint, endPoint, newJointSection, newOtherSection, provisionalRail1);
            }

            internal bool gha(Edge candidate)
            {
                return TruncationScope().gha(candidate);
            }

            internal Edge ghb(Edge tangentRailOnSupport1, Edge provisionalRail1, Face support1, GeoPoint oldRail1Start, GeoPoint anchorOnRail1)
            {
                TruncatedStripeScope scope = TruncationScope();
                Edge exact = scope.ghb(tangentRailOnSupport1, provisionalRail1, support1, oldRail1Start, anchorOnRail1);
                // The failure text of the exact rail attempt is copied back into this state; among
                // the truncation forwards, only this one writes scope state back.
                exactRailFailure = scope.exactRailFailure;
                return exact;
            }

            internal bool ghc(Edge candidate)
            {
                return TruncationScope().ghc(candidate);
            }

            internal bool IxviToAssertCalculationEdgeDeleted(Edge sectionEdge, Edge stripeEdge, IEnumerable<Face> p2, string p3)
            {
                // A tracked calculation edge is deleted for good here, its registrations passing to the replacement;
                // an untracked one only has to be gone from the audited faces.
                if (sectionEdge != null && roundEdgesCalculationEdges.Contains(sectionEdge)) return DeleteCalculationEdge(sectionEdge, stripeEdge, p2, p3);
                // Presence is tested by reference in each audited face's full edge list; a null
                // edge or a null face list counts as gone.
                bool survived = sectionEdge != null && p2 != null && p2.Any(face => face != null && face.AllEdges.Any(edge => ReferenceEquals(edge, sectionEdge)));
                if (survived) WriteTrace("calculation edge survived face replacement stage=" + (p3 ?? "unknown") + " edge=" + sectionEdge.GetHashCode());
                // True means the edge is gone; a surviving edge is traced with its stage, or
                // unknown when none is given.
                return !survived;
            }

            internal void IxviToDeleteCalculationEdge(Edge sectionEdge)
            {
                // The edge is cut from every face whose loops no longer hold it, and from its vertices when no face is left.
                if (sectionEdge == null) return;
                // Only faces whose loops no longer hold the edge are disconnected; a face that
                // still uses it keeps the link.
                foreach (Face face in new[] { sectionEdge.PrimaryFace, sectionEdge.SecondaryFace })
                    if (face != null && !face.AllEdges.Any(edge => ReferenceEquals(edge, sectionEdge))) sectionEdge.DisconnectFromFace(face);
                // The vertex links are dropped only once both face slots are empty, so an edge
                // still attached to one face stays on its vertices.
                if (sectionEdge.PrimaryFace == null && sectionEdge.SecondaryFace == null) sectionEdge.DisconnectFromVertices();
            }

            internal void IxviToDeleteReplacedCalculationCurve(ICurve authoritativeBoundary, string p1)
            {
                RetireConstructionRail(authoritativeBoundary, p1);
            }

            internal Edge IxviToFindCollapsedWallSectionEdge(GeoPoint startPoint, GeoPoint endPoint, ICurve sectionCurve, ref CommonCornerScope a, ref CollapsedWallScope c)
            {
                // The edge of the collapsed wall whose vertices lie on the two ends (within 20 corner tolerances) and
                // whose middle lies closest to the section curve.
                Edge best = null;
                double bestCost = double.MaxValue;
                foreach (Edge candidate in c.collapsedWallFace?.AllEdges ?? new Edge[0])
                {
                    if (candidate?.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null) continue;
                    // The end gap allows either orientation: for each pairing the worse end gap is
                    // taken, and the better pairing is kept. Example: Vertex1 0.01 from the start
                    // and Vertex2 0.02 from the end give 0.02, however far off the crossed pairing
                    // is.
                    double ends = Math.Min(Math.Max(candidate.Vertex1.Position | startPoint, candidate.Vertex2.Position | endPoint),
                        Math.Max(candidate.Vertex1.Position | endPoint, candidate.Vertex2.Position | startPoint));
                    // Edges whose ends are more than 20 corner tolerances away are skipped; with
                    // no collapsed wall face, the loop sees no edges and null is returned.
                    if (ends > a.cornerTolerance * 20.0) continue;
                    // The cost adds the end gap to the distance from the candidate's midpoint to
                    // the section curve; without a section curve only the end gap counts. The
                    // strict < keeps the earlier edge on a tie.
                    double cost = ends + (sectionCurve == null ? 0.0 : sectionCurve.DistanceTo(candidate.Curve3D.PointAt(0.5)));
                    if (cost < bestCost)
                    {
                        bestCost = cost;
                        best = candidate;
                    }
                }
                return best;
            }

            internal Edge IxviToFindEdgeOnCurve(Face pointCornerFace, ICurve synchronizedSectionCurve, out bool stripeSameAsLens, out double sectionDeviation)
            {
                return FindFaceEdgeAlong(pointCornerFace, synchronizedSectionCurve, out stripeSameAsLens, out sectionDeviation);
            }

            internal Edge IxviToFindPatchBoundaryEdge(Face patchFace, GeoPoint startPoint, GeoPoint endPoint, ref CommonCornerScope a)
            {
                PerimeterTransitionScope scope = new PerimeterTransitionScope { planarPerimeterTransition = patchFace };
                // A null face gives null; the scope only tells FindTransitionEdge which face to
                // search.
                return patchFace == null ? null : FindTransitionEdge(startPoint, endPoint, ref a, ref scope);
            }

            internal Edge IxviToFindSetbackBoundaryEdge(Face setbackFace, GeoPoint wallStart, GeoPoint wallEnd, ref CommonCornerScope a)
            {
                PerimeterTransitionScope scope = new PerimeterTransitionScope { planarPerimeterTransition = setbackFace };
                return setbackFace == null ? null : FindTransitionEdge(wallStart, wallEnd, ref a, ref scope);
            }

            internal bool IxviToReplaceEdgeLikePointCorner(Edge requestedBoundary, Face patchFace, Face curvedWallSupport, ICurve2D sectionPCurve, double cornerTolerance, out Edge sharedBoundary, out string shareReason, bool p7, ICurve replacementCurve)
            {
                // The point-corner replacement is the full fyq, with the patch face as the
                // generated face, the curved wall as the support and the section pcurve on that
                // support.
                return fyq(requestedBoundary, patchFace, curvedWallSupport, sectionPCurve, cornerTolerance, out sharedBoundary, out shareReason, p7, replacementCurve);
            }

            internal void gay(Edge rail)
            {
                CoonsJointScope scope = CoonsScope();
                gay(rail, ref scope);
            }

            /// <summary>
            /// The parameters in [0,1] where the function has a local minimum: 64 samples, each lowest sample
            /// refined by golden-section search between its neighbours.
            /// </summary>
            private static List<double> LocalMinima(Func<double, double> f)
            {
                const int samples = 64;
                double[] values = new double[samples + 1];
                // 65 samples at i/64, both ends of [0,1] included.
                for (int i = 0; i <= samples; i++) values[i] = f(i / (double)samples);
                List<double> minima = new List<double>();
                // Golden-section ratio, about 0.618.
                double ratio = (Math.Sqrt(5.0) - 1.0) / 2.0;
                for (int i = 0; i <= samples; i++)
                {
                    // A sample counts as a minimum when it is finite and neither neighbour is
                    // strictly lower; on a flat run every sample qualifies, giving several
                    // near-equal minima. A NaN neighbour never blocks a sample, since comparisons
                    // with NaN are false.
                    if (!double.IsFinite(values[i]) || (i > 0 && values[i - 1] < values[i]) || (i < samples && values[i + 1] < values[i])) continue;
                    // The bracket spans the two neighbouring samples, clamped at the ends: sample
                    // 0 searches [0, 1/64], sample 10 searches [9/64, 11/64].
                    double low = Math.Max(0, i - 1) / (double)samples, high = Math.Min(samples, i + 1) / (double)samples;
                    // Sixty steps shrink the bracket by 0.618^60, about 3e-13, so a 2/64 bracket
                    // ends near 1e-14 wide; each step calls f twice, so one minimum costs 120
                    // calls on top of the 65 samples.
                    for (int iteration = 0; iteration < 60; iteration++)
                    {
                        double first = high - ratio * (high - low), second = low + ratio * (high - low);
                        // On equal values the upper bound moves, keeping the lower part of the
                        // bracket.
                        if (f(first) <= f(second)) high = second;
                        else low = first;
                    }
                    // The bracket midpoint is reported, so a minimum at an end of [0,1] comes back
                    // slightly inside it.
                    minima.Add((low + high) / 2.0);
                }
                return minima;
            }

            /// <summary>The scope of the exact Coons promotion (TryPromoteExactCoonsStripe) over this state's fields.</summary>
            private CoonsJointScope CoonsScope()
            {
                return new CoonsJointScope { boundaryTolerance = boundaryTolerance, exactJointCurve = exactJointCurve, newFace = newFace, oldFace = oldFace };
            }

            /// <summary>The scope of the truncated stripe rebuild (TryRebuildTruncatedStripe) over this state's fields.</summary>
            private TruncatedStripeScope TruncationScope()
            {
                // stripes = this lets the scope call back into this state, and exactRailFailure is
                // copied in so the scope starts from the current failure text.
                return new TruncatedStripeScope
                {
                    oldJointSectionPCurve = oldJointSectionPCurve, oldFace = oldFace, newFace = newFace, newJointSection = newJointSection,
                    provisionalRail1 = provisionalRail1, provisionalRail2 = provisionalRail2, exactRail1 = exactRail1, exactRail2 = exactRail2,
                    tolerance = tolerance, sectionAtConstantU = sectionAtConstantU, exactRailFailure = exactRailFailure, stripes = this
                };
            }
        }

        partial class CylinderContactScope
        {
            internal GeoPoint DropPL(GeoPoint position, GeoPoint location, GeoVector direction)
            {
                return Geometry.DropPL(position, location, direction);
            }
        }

        partial class OffsetBlendScope
        {
            internal bool cxm(ISurface offsetSurface1, ISurface offsetSurface2, ISurface cornerPlaneSurface, ref GeoPoint cornerPlanePoint, ref GeoPoint2D sourceFirstAxis, ref GeoPoint2D sourceSecondAxis, ref GeoPoint2D cornerPlaneUv)
            {
                return TryProjectToThreeSurfaces(offsetSurface1, offsetSurface2, cornerPlaneSurface, ref cornerPlanePoint, ref sourceFirstAxis, ref sourceSecondAxis, ref cornerPlaneUv);
            }
        }

        partial class StripeAssemblyScope
        {
            /// <summary>
            /// The four allow flags are copied into every CompleteBRepUnion that UnionScope builds.
            /// </summary>
            public bool allowClosedSmoothLoop;

            public bool allowCurvedCommonSupport;

            public bool allowDistributedJunctionPatches;

            public bool allowMixedOpenSmoothChain;

            public List<Face> assembledFaces;

            internal bool cnm(ICurve2D previousCurve, double nextParameter, double previousParameter, out ICurve2D trimmedPrevious)
            {
                return TryTrimCurve2D(previousCurve, nextParameter, previousParameter, out trimmedPrevious);
            }

            internal string coe(Face key, IEnumerable<Edge> p1)
            {
                // The result is returned as text, since bool.ToString gives "True" or "False".
                return BRepOperation.IsInOneStoredLoop(key, p1).ToString();
            }

            internal bool TryFitReceivingPCurve(ICurve2D existingRollingReceivingSeam, out ICurve2D rollingReceiverCurve, out double rollingResidual, Edge roundedRollingBoundary, Face receivingFace, double roundedCurveTolerance)
            {
                // The receiving pcurve fits when, in one of its two directions, 17 samples on the receiving surface stay
                // on the rounded boundary's curve; the smaller of the two largest deviations is reported.
                rollingReceiverCurve = null;
                rollingResidual = double.MaxValue;
                if (existingRollingReceivingSeam == null || roundedRollingBoundary?.Curve3D == null || receivingFace?.Surface == null) return false;
                double direct = 0.0, reverse = 0.0;
                // 17 samples at i/16: the direct pass pairs the rounded boundary's point with the
                // seam at the same parameter, the reverse pass with the seam at 1 − t.
                for (int i = 0; i <= 16; i++)
                {
                    GeoPoint spatial = roundedRollingBoundary.Curve3D.PointAt(i / 16.0);
                    direct = Math.Max(direct, spatial | receivingFace.Surface.PointAt(existingRollingReceivingSeam.PointAt(i / 16.0)));
                    reverse = Math.Max(reverse, spatial | receivingFace.Surface.PointAt(existingRollingReceivingSeam.PointAt(1.0 - i / 16.0)));
                }
                // Example: direct 0.5 and reverse 1e-7 give a residual of 1e-7, which a tolerance
                // of 1e-6 accepts.
                rollingResidual = Math.Min(direct, reverse);
                if (!double.IsFinite(rollingResidual)) return false;
                // The seam is handed out whenever the residual is finite, even when the tolerance
                // test then fails, so the caller gets the curve together with its residual.
                rollingReceiverCurve = existingRollingReceivingSeam;
                return rollingResidual <= roundedCurveTolerance;
            }

            /// <summary>
            /// gqz copies this into the support trim scope before each call, so that scope works
            /// with the latest committed replacement.
            /// </summary>
            public Face committedTrimmedReplacement;

            public Dictionary<Face, List<Edge>> curvedJunctionRailsBySupport;

            public HashSet<Edge> curvedJunctionRailsConsumedByStripeOnSupport;

            public Face directClosedCommonSupport;

            /// <summary>
            /// Copied into each CompleteBRepUnion and into the CurvedJunctionContext that gnn
            /// builds.
            /// </summary>
            public double endpointTolerance;

            public HashSet<Edge> exactStripeSupportBoundariesProtectedFromPaving;

            public Func<Edge, bool> gmk;

            internal void LogUnionStage(string p0)
            {
                // Each union forward builds a new CompleteBRepUnion; the knownIntersections
                // dictionary and trace delegate it gets are the ones this scope holds, so changes
                // made through them persist, while the union's own fields end with the call.
                UnionScope().LogStage(p0);
            }

            internal bool gmp(Edge p0)
            {
                return UnionScope().ValidRail(p0);
            }

            internal bool IsLivePhysicalJunctionRail(Edge key)
            {
                // A live physical curved junction rail: marked physical and still a valid rail.
                return IsPhysicalJunctionRail(key) && gmp(key);
            }

            internal bool IsCalculationOrConstructionRail(Edge rail)
            {
                // Flagged: the rail's curve carries the calculation or the construction-only mark.
                return rail?.Curve3D != null && (IsCalculationRail(rail) || IxviToIsConstructionOnlyRail(rail.Curve3D));
            }

            internal void gms(Edge edge2)
            {
                UnionScope().CaptureRailIfRequested(edge2);
            }

            internal bool gmu(Edge rail)
            {
                return UnionScope().IsDeletedOrMarkedEdge(rail);
            }

            internal bool IsCalculationOnlyRail(Edge rail)
            {
                // Calculation only: flagged and not marked as a physical curved junction rail.
                return IsCalculationOrConstructionRail(rail) && !IsPhysicalJunctionRail(rail);
            }

            /// <summary>
            /// A rail without a 3D curve is neither physical nor flagged, so it is not a
            /// calculation-only rail either.
            /// </summary>
            internal bool IsPhysicalJunctionRail(Edge rail)
            {
                return rail?.Curve3D != null && IxviToIsPhysicalCurvedJunctionRail(rail.Curve3D);
            }

            internal bool gnc(Edge calculationRail)
            {
                // True while the union does not report the rail as removed.
                return !UnionScope().IsRemovedEdge(calculationRail);
            }

            internal void RetireConstructionRail(Edge edge2, string p1)
            {
                // The discarded rail leaves every registration: intersections, support rail lists and tangent rail slots.
                if (edge2 == null) return;
                // Removing an absent key does nothing, so a rail that was never registered is
                // retired without error.
                knownIntersections.Remove(edge2);
                // List.Remove drops only the first occurrence in each support's list; null lists
                // are skipped.
                foreach (List<Edge> rails in curvedJunctionRailsBySupport.Values) rails?.Remove(edge2);
                foreach (Edge[] rails in tangentRailsBySelectedEdge.Values)
                    if (rails != null)
                        for (int i = 0; i < rails.Length; i++)
                            if (ReferenceEquals(rails[i], edge2)) rails[i] = null;
                // trace is optional, and the stage falls back to unknown.
                trace?.Invoke("construction rail retired stage=" + (p1 ?? "unknown") + " rail=" + edge2.GetHashCode());
            }

            internal Edge gni(Edge edge4)
            {
                return UnionScope().CommitTrimmedCalculationEdge(edge4);
            }

            internal bool gnj(Edge calculationRail, Face item14, Edge item12, bool item13, IEnumerable<Face> p4, string p5)
            {
                return UnionScope().CommitSelectedPhysicalEdge(calculationRail, item14, item12, item13, p4, p5);
            }

            internal bool gnn(Edge candidateEdge, Face item2, Face supportFace, out GeoPoint exactTangentPointValue)
            {
                // A new CurvedJunctionContext carrying only endpointTolerance is made for each
                // call.
                return new CurvedJunctionContext { endpointTolerance = endpointTolerance }.TryGetSingleTangentPoint(candidateEdge, item2, supportFace, out exactTangentPointValue);
            }

            internal bool gny(Vertex vertex1, Vertex vertex12)
            {
                return VerticesCoincide(vertex1, vertex12);
            }

            internal bool gnz(List<Edge> remaining, out List<Tuple<Edge, bool>> ordered)
            {
                return TryOrderRailChain(remaining, out ordered);
            }

            internal bool goc(Face sourceSupport, Face currentReplacement, Edge p2, out Face trimmedReplacement, IReadOnlyList<Edge> railsWhichMustRemain)
            {
                return UnionScope().TrimSupportFaceByRailPatch(sourceSupport, currentReplacement, p2, out trimmedReplacement, railsWhichMustRemain);
            }

            // TryOrderRailChain and TryTrimSupportByRailChain (BRepOperation.RailChains.cs) store their chain state in these
            // scopes; the members below work on that state.
            private RailChainScope railChainScope;

            private SupportTrimScope supportTrimScope;

            internal int RailCountAtVertex(Vertex vertex1)
            {
                return railChainScope.RailCountAtVertex(vertex1);
            }

            internal bool TryLocateOnOutline(GeoPoint2D startPoint, GeoPoint position, out double sideMultiplier, out double gap)
            {
                return supportTrimScope.TryLocateOnOutline(startPoint, position, out sideMultiplier, out gap);
            }

            internal void gqu(string p0, GeoPoint position)
            {
                supportTrimScope.gqu(p0, position);
            }

            internal void gqv(bool p0, out Edge edge2, out List<Edge> consumedChainRails)
            {
                supportTrimScope.gqv(p0, out edge2, out consumedChainRails);
            }

            internal List<ICurve2D> gqw(double sideMultiplier, double sideMultiplier2)
            {
                return supportTrimScope.gqw(sideMultiplier, sideMultiplier2);
            }

            internal Face gqx(Edge item2)
            {
                return supportTrimScope.gqx(item2);
            }

            internal Face gqy(List<ICurve2D> p0)
            {
                return supportTrimScope.gqy(p0);
            }

            internal bool gqz((Edge, Edge, Edge, bool, Face) replacement)
            {
                // The latest committed replacement is handed to the support trim scope before it
                // runs.
                supportTrimScope.committedTrimmedReplacement = committedTrimmedReplacement;
                return supportTrimScope.gqz(replacement);
            }

            internal void gsx(string p0)
            {
                // Each sewing forward builds a new ClosedFaceSewingScope that shares this scope's
                // collections and has this object as its assembly; sequence arguments are turned
                // into arrays or lists first, and a null sequence stays null.
                SewingScope().gsx(p0);
            }

            internal List<Tuple<Face, Edge>> gsy()
            {
                return SewingScope().gsy();
            }

            internal bool gtc(Edge item2, Edge item22)
            {
                return SewingScope().gtc(item2, item22);
            }

            internal bool gtd(ICurve curve3D, ICurve curve3D2, bool p2)
            {
                return SewingScope().gtd(curve3D, curve3D2, p2);
            }

            internal bool gte(ICurve curve3D, GeoPoint position, out double param, out GeoPoint projected)
            {
                return SewingScope().TryProjectOnBoundary(curve3D, position, out param, out projected);
            }

            internal bool gtf(Edge p0, Edge p1, bool p2)
            {
                return SewingScope().gtf(p0, p1, p2);
            }

            internal bool gtg(Edge candidate, Edge other, out double endpointOnlyDeviation)
            {
                return SewingScope().TryMeasureEdgePairDeviation(candidate, other, out endpointOnlyDeviation);
            }

            internal bool gth(int boundaryIndex)
            {
                return SewingScope().gth(boundaryIndex);
            }

            internal bool gtj(Face key, IEnumerable<Edge> p1, IEnumerable<Edge> value)
            {
                return SewingScope().TryRemovePlanarPointLobe(key, p1?.ToArray(), value?.ToList());
            }

            internal bool gtk(int boundaryIndex)
            {
                return SewingScope().HasMatchingOpenEdge(boundaryIndex);
            }

            internal bool gtl(int currentIndex, int otherIndex)
            {
                // Both indices address the open list directly and its Item2 values are compared,
                // so both must be valid indices into open.
                return SewingScope().EdgesTouch(open[currentIndex].Item2, open[otherIndex].Item2);
            }

            internal bool gtm(IEnumerable<int> ownerComponent, out List<int> pairedBoundaries, out List<bool> reversed)
            {
                return SewingScope().TryOrderChain(ownerComponent?.ToList(), out pairedBoundaries, out reversed);
            }

            internal Face gtn(int index)
            {
                return SewingScope().OwnerOf(index);
            }

            internal IEnumerable<GeoPoint> gto(int index)
            {
                return SewingScope().EndpointsOf(index);
            }

            internal Face gtp(int index)
            {
                return SewingScope().OpenEdgeFace(index);
            }

            internal IEnumerable<GeoPoint> gtr(int index)
            {
                return SewingScope().OpenEdgeEndpoints(index);
            }

            internal bool gts(ICurve curve3D, Edge coonsEdge, Face coonsOwner, out double ownerCoonsResidual)
            {
                return SewingScope().CurveMatchesBoundary(curve3D, coonsEdge, coonsOwner, out ownerCoonsResidual);
            }

            internal void gtt(Face sewFace, IEnumerable<Edge> p1)
            {
                SewingScope().MergeLoopVertices(sewFace, p1?.ToArray());
            }

            internal void NormalizeLoopPCurveDirections(Face sewFace, IEnumerable<Edge> outlineEdges)
            {
                SewingScope().NormalizeLoopPCurveDirections(sewFace, outlineEdges?.ToArray());
            }

            internal bool gtv(Face sewFace, int faceIndex, out Face[] splitFaces)
            {
                return SewingScope().TrySplitCylinderFace(sewFace, faceIndex, out splitFaces);
            }

            internal void gty(Face sewFace)
            {
                SewingScope().RepairProjectedPCurves(sewFace);
            }

            public List<Face> junctionFaces;

            public Dictionary<Edge, Tuple<Face, Face>> knownIntersections;

            public double localPrecision;

            public bool practicalJunctionPatchAttempted;

            public double radius;

            public Dictionary<Edge, Tuple<ICurve, Face>> rawFillets;

            public Edge[] selectedEdges;

            public Edge sourceShell;

            public Dictionary<Edge, Edge[]> tangentRailsBySelectedEdge;

            public Action<string> trace;

            public Dictionary<Edge, Edge> transactionEdges;

            public Dictionary<Face, Face> transactionFaces;

            /// <summary>The support trim scope (CompleteBRepUnion) over this state's fields.</summary>
            private CompleteBRepUnion UnionScope()
            {
                // Only the flags, directClosedCommonSupport, the two tolerances, trace and
                // knownIntersections are handed over; the other registries of this scope are not
                // given to the union.
                return new CompleteBRepUnion
                {
                    allowClosedSmoothLoop = allowClosedSmoothLoop, allowCurvedCommonSupport = allowCurvedCommonSupport, allowDistributedJunctionPatches = allowDistributedJunctionPatches,
                    allowMixedOpenSmoothChain = allowMixedOpenSmoothChain, directClosedCommonSupport = directClosedCommonSupport, endpointTolerance = endpointTolerance,
                    localPrecision = localPrecision, trace = trace, knownIntersections = knownIntersections
                };
            }

            /// <summary>The scope of the known closed-face sewing (gpc) over this state's fields.</summary>
            private ClosedFaceSewingScope SewingScope()
            {
                // assembly = this gives the sewing scope a way back to this object and its
                // members.
                return new ClosedFaceSewingScope
                {
                    watchedJunctionRails = watchedJunctionRails, faces = faces, faceSet = faceSet, boundarySearchBounds = boundarySearchBounds, pairTolerance = pairTolerance,
                    preflightPoints = preflightPoints, preflightParameters = preflightParameters, open = open, assembly = this
                };
            }

            internal bool gpd(Face face, Edge[] loop, double tolerance)
            {
                abe scope = default;
                return gpd(face, loop, ref scope);
            }
        }
    }
}
