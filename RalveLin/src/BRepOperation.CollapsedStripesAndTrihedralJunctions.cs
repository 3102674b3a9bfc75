/*
 * Works inside the fillet-stripe state while edges are rounded. Depending on the case, it keeps or
 * rebuilds a stripe face on its original analytic surface, swaps provisional boundary edges for
 * exact intersection edges, trims a stripe where it meets an open curved terminal face (or caps it
 * with a rolling-ball end), re-lifts section curves from the stripe surface, and picks the section
 * curve used at a rolling-ball junction. The methods share the state's dictionaries (rawFillets,
 * filletStripes, tangentialIntersectionEdges, rollingSetbackPoints,
 * trihedralJunctionAxialParameters, collapsedMixedDirectionOriginalSections) and its radius field.
 * Most checks that fail return the unchanged input, null or false, often after writing a trace
 * line, rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            /// <summary>
            /// Returns the face to use for a collapsed stripe. The first choice is a clone of the
            /// raw fillet face recorded for source, used when its cylinder, torus or sphere trim
            /// curves pair up with the patch's curves. With exactTrimOnly set, it stops after that.
            /// Otherwise, for cylinder, torus or swept surfaces, it rebuilds a face on the original
            /// surface from the patch outline projected into uv. Any failed check, and any
            /// exception in the rebuild, returns provisionalPatch itself.
            /// </summary>
            internal RalveLin.GeoObject.Face PreserveCollapsedStripeSurface(Edge source, RalveLin.GeoObject.Face provisionalPatch, [Optional][DefaultParameterValue(false)] bool exactTrimOnly, ref BoundaryPrecisionScope scope)
            {
                Tuple<ICurve, RalveLin.GeoObject.Face> original;
                // The original surface comes only from rawFillets, keyed by the source edge;
                // without such an entry there is nothing to preserve.
                if (source == null || provisionalPatch == null || !rawFillets.TryGetValue(source, out original) || original?.Item2?.Surface == null)
                {
                    return provisionalPatch;
                }

                ISurface surface = original.Item2.Surface;
                if (surface is ICylinder || surface is ToroidalSurface || surface is SphericalSurface)
                {
                    CurveReplacementScope trim = new CurveReplacementScope();
                    // The tolerance scales with the fillet radius, with Precision.eps as the
                    // floor; for radius 5 it is 5e-9 unless Precision.eps is larger.
                    trim.exactTolerance = Math.Max(Precision.eps, Math.Abs(radius) * 1e-09);
                    // The old curves come from the original face's edges and the new ones from the
                    // patch's edges, each filtered by the scope's own predicates.
                    trim.oldCurves = original.Item2.AllEdges.Where(trim.ghy).Select(e => e.Curve3D).ToArray();
                    trim.newCurves = provisionalPatch.AllEdges.Where(trim.ghz).Select(e => e.Curve3D).ToArray();
                    // Equal counts are required first, so a patch with an extra or missing trim
                    // curve never takes the exact-copy path. The original is cloned so the face
                    // stored in rawFillets is not handed out.
                    if (trim.oldCurves.Length == trim.newCurves.Length && trim.oldCurves.All(trim.HasSingleCoincidentCurve) && trim.newCurves.All(trim.gic))
                    {
                        WriteTrace("collapsed stripe retained exact original trim " + surface.GetType().Name);
                        return (RalveLin.GeoObject.Face)original.Item2.Clone();
                    }
                }

                // Callers passing exactTrimOnly accept only the exact copy and skip the projection
                // rebuild below.
                if (exactTrimOnly)
                {
                    return provisionalPatch;
                }

                // A sphere qualifies for the exact copy but not for the rebuild, while
                // GeneralSweptCurve qualifies only for the rebuild.
                if (!(surface is ICylinder) && !(surface is ToroidalSurface) && !(surface is GeneralSweptCurve))
                {
                    return provisionalPatch;
                }

                try
                {
                    Edge[] outline = provisionalPatch.OutlineEdges;
                    // The outline must have at least three edges for the rebuild to go ahead; a
                    // missing outline also returns the patch.
                    if (outline == null || outline.Length < 3)
                    {
                        return provisionalPatch;
                    }

                    List<ICurve2D> segments = new List<ICurve2D>(outline.Length);
                    // The rebuild checks use a tolerance 40 times the scope's boundary precision;
                    // for example, a precision of 1e-6 gives 4e-5.
                    double tolerance = scope.boundaryPrecision * 40.0;
                    for (int n = 0; n < outline.Length; n++)
                    {
                        Edge edge = outline[n];
                        ICurve curve = edge?.Curve3D;
                        if (curve == null)
                        {
                            return provisionalPatch;
                        }

                        // Nine points per edge, at parameters 0, 0.125, ..., 1, are projected to
                        // uv and evaluated back. Any point that moves more than the tolerance
                        // shows the edge is not on the original surface, and the patch is kept.
                        for (int k = 0; k <= 8; k++)
                        {
                            GeoPoint point = curve.PointAt(k / 8.0);
                            GeoPoint2D uv = surface.PositionOf(point);
                            GeoPoint onSurface = surface.PointAt(uv);
                            if ((point | onSurface) > tolerance)
                            {
                                return provisionalPatch;
                            }
                        }

                        ICurve2D projected = surface.GetProjectedCurve(curve, scope.boundaryPrecision);
                        if (projected == null)
                        {
                            return provisionalPatch;
                        }

                        // Vertex positions are taken as the patch uses the edge
                        // (StartVertex/EndVertex with the patch), so the uv segment follows the
                        // loop's direction, not the curve's own direction.
                        GeoPoint edgeStart = edge.StartVertex(provisionalPatch).Position;
                        GeoPoint edgeEnd = edge.EndVertex(provisionalPatch).Position;
                        GeoPoint projectedStart = surface.PointAt(projected.StartPoint);
                        GeoPoint projectedEnd = surface.PointAt(projected.EndPoint);
                        // Summed endpoint distances pick the orientation. If the projection runs
                        // from the edge's end to its start, reversed is near zero while
                        // sameDirection is about twice the edge length, so the curve is flipped.
                        double sameDirection = (projectedStart | edgeStart) + (projectedEnd | edgeEnd);
                        double reversed = (projectedStart | edgeEnd) + (projectedEnd | edgeStart);
                        if (reversed < sameDirection)
                        {
                            projected.Reverse();
                        }

                        if (segments.Count > 0)
                        {
                            // AdjustPeriodic is given the previous segment's extent so that the
                            // new piece is placed next to it on a periodic surface. The 3D gap
                            // test that follows still rejects the outline if the pieces do not
                            // meet.
                            SurfaceHelper.AdjustPeriodic(surface, segments[segments.Count - 1].GetExtent(), projected);
                            GeoPoint previousEnd = surface.PointAt(segments[segments.Count - 1].EndPoint);
                            GeoPoint currentStart = surface.PointAt(projected.StartPoint);
                            if ((previousEnd | currentStart) > tolerance)
                            {
                                return provisionalPatch;
                            }

                            // The start is snapped onto the previous end so the uv chain is
                            // connected exactly, not merely within tolerance.
                            projected.StartPoint = segments[segments.Count - 1].EndPoint;
                        }

                        segments.Add(projected);
                    }

                    GeoPoint lastEnd = surface.PointAt(segments[segments.Count - 1].EndPoint);
                    GeoPoint firstStart = surface.PointAt(segments[0].StartPoint);
                    // The loop must also close in 3D, last end to first start, within the same
                    // tolerance.
                    if ((lastEnd | firstStart) > tolerance)
                    {
                        return provisionalPatch;
                    }

                    // The closing point is snapped the same way before the border is built from
                    // the oriented list.
                    segments[segments.Count - 1].EndPoint = segments[0].StartPoint;
                    Border border = Border.FromOrientedList(segments.ToArray(), true);
                    if (border == null)
                    {
                        return provisionalPatch;
                    }

                    RalveLin.GeoObject.Face face = RalveLin.GeoObject.Face.MakeFace(surface.Clone(), new SimpleShape(border));
                    // A face that cannot be made, or that fails its own consistency check, falls
                    // back to the patch.
                    if (face == null || !face.CheckConsistency())
                    {
                        return provisionalPatch;
                    }

                    // Attributes and the outward flag are taken from the original raw face, so the
                    // rebuilt face keeps the stripe's look and side.
                    face.CopyAttributes(original.Item2);
                    face.OrientedOutward = original.Item2.OrientedOutward;
                    WriteTrace("collapsed stripe preserved analytic surface source=" + source.GetHashCode().ToString() + " surface=" + surface.GetType().Name);
                    return face;
                }
                catch
                {
                    // Any exception in projection, border or face building is treated as a failed
                    // rebuild.
                    return provisionalPatch;
                }
            }

            /// <summary>
            /// Asks fyq for an exact edge to replace the provisional one. If fyq refuses, the
            /// reason is traced and false is returned. Otherwise the exact edge is put into patch
            /// with an orientation taken from vertex distances and a tolerance 20 times the
            /// boundary precision. The result is whatever ReplaceEdgeKnownDirection reports; exact
            /// keeps fyq's output even when that replacement fails.
            /// </summary>
            internal bool ReplaceCollapsedSharedBoundary(RalveLin.GeoObject.Face patch, RalveLin.GeoObject.Face support, Edge provisional, ICurve2D supportPCurve, out Edge exact, ref BoundaryPrecisionScope scope)
            {
                exact = null;
                if (provisional == null || supportPCurve == null)
                {
                    return false;
                }

                string reason;
                if (!fyq(provisional, patch, support, supportPCurve, scope.boundaryPrecision, out exact, out reason, false, null))
                {
                    WriteTrace("collapsed shared boundary rejected: " + (reason ?? "unknown"));
                    return false;
                }

                // If the provisional edge runs A→B and the exact one B→A, sameDirection is about
                // 2·|AB| and reversed about 0, so the known-direction flag passed below is false.
                double sameDirection = (provisional.Vertex1.Position | exact.Vertex1.Position) + (provisional.Vertex2.Position | exact.Vertex2.Position);
                double reversed = (provisional.Vertex1.Position | exact.Vertex2.Position) + (provisional.Vertex2.Position | exact.Vertex1.Position);
                return patch.ReplaceEdgeKnownDirection(provisional, exact, sameDirection <= reversed, true, scope.boundaryPrecision * 20.0, true, null, true);
            }

            /// <summary>
            /// Trims a fillet stripe at an open endpoint where it meets a terminal face of toRound.
            /// Only two kinds of stripe qualify: a stripe along a line on a cylindrical stripe
            /// surface, and a rolling-ball stripe between certain support surface pairs. On
            /// success, it replaces the stripe's entries in filletStripes and rawFillets and
            /// re-keys its edges in tangentialIntersectionEdges. Any exception outside the cap
            /// branch's filter returns false.
            /// </summary>
            internal bool TrimCurvedOpenTerminal(Edge source, Vertex endpoint)
            {
                SectionTrimState trimState = default;
                CapState capState = default;
                OpenTerminalTrimScope context = new OpenTerminalTrimScope();
                context.stripes = this;
                context.source = source;
                context.endpoint = endpoint;
                // An edge with no stripe record has nothing to trim.
                if (!filletStripes.TryGetValue(context.source, out context.stripe))
                {
                    return false;
                }

                context.linearStripe = context.source.Curve3D is Line && context.stripe.StripeFace.Surface is CylindricalSurface;
                if (context.stripe.StripeFace.Surface is RollingBallFilletSurface)
                {
                    // The rolling case covers NURBS–cylinder and torus–cylinder support pairs in
                    // either order, and NURBS–NURBS.
                    context.rollingStripe = (context.source.PrimaryFace.Surface is NurbsSurface && context.source.SecondaryFace.Surface is CylindricalSurface)
                        || (context.source.SecondaryFace.Surface is NurbsSurface && context.source.PrimaryFace.Surface is CylindricalSurface)
                        || (context.source.PrimaryFace.Surface is ToroidalSurface && context.source.SecondaryFace.Surface is CylindricalSurface)
                        || (context.source.SecondaryFace.Surface is ToroidalSurface && context.source.PrimaryFace.Surface is CylindricalSurface)
                        || (context.source.PrimaryFace.Surface is NurbsSurface && context.source.SecondaryFace.Surface is NurbsSurface);
                }
                else
                {
                    context.rollingStripe = false;
                }

                if (!context.linearStripe && !context.rollingStripe)
                {
                    return false;
                }

                // The terminal face is the first face of toRound accepted by the scope's gii
                // predicate.
                context.terminal = toRound.Faces.FirstOrDefault(context.gii);
                if (context.terminal == null)
                {
                    return false;
                }

                try
                {
                    // The direction is stored in trimState before gij and dar, which both receive
                    // that state by reference.
                    trimState.direction = context.source.Curve3D.StartDirection.Normalized;
                    GeoPoint railPoint1, railPoint2;
                    try
                    {
                        railPoint1 = context.gij(context.stripe.TangentRailOnSupport1, ref trimState);
                        railPoint2 = context.gij(context.stripe.TangentRailOnSupport2, ref trimState);
                    }
                    catch (InvalidOperationException) when (context.rollingStripe && context.terminal.Surface is NurbsSurface
                        && ((context.stripe.Support1.Surface is NurbsSurface && context.stripe.Support2.Surface is CylindricalSurface)
                            || (context.stripe.Support2.Surface is NurbsSurface && context.stripe.Support1.Surface is CylindricalSurface)))
                    {
                        // This branch runs only when gij throws InvalidOperationException for a
                        // rolling stripe with a NURBS terminal and a NURBS/cylinder support pair;
                        // other exceptions go to the outer catch. Instead of an exact trim, it
                        // builds an end cap from the rail on the NURBS support, with the other
                        // support as the cap's second face.
                        RalveLin.GeoObject.Face nurbsSupport = context.stripe.Support1.Surface is NurbsSurface ? context.stripe.Support1 : context.stripe.Support2;
                        RalveLin.GeoObject.Face otherSupport = ReferenceEquals(nurbsSupport, context.stripe.Support1) ? context.stripe.Support2 : context.stripe.Support1;
                        Edge nurbsRail = ReferenceEquals(nurbsSupport, context.stripe.Support1) ? context.stripe.TangentRailOnSupport1 : context.stripe.TangentRailOnSupport2;
                        GeoPoint railEnd = context.gij(nurbsRail, ref trimState);
                        // The section at the endpoint follows vertex order: Vertex1 gives
                        // SectionEdge1, and any other vertex gives SectionEdge2.
                        Edge capSection = ReferenceEquals(context.endpoint, context.source.Vertex1) ? context.stripe.SectionEdge1 : context.stripe.SectionEdge2;
                        // The start of the NURBS rail is the rail vertex closer to the cap
                        // section's midpoint, so the shortened rail keeps the end away from the
                        // cap.
                        GeoPoint capRailStart = (nurbsRail.Vertex1.Position | capSection.Curve3D.PointAt(0.5)) < (nurbsRail.Vertex2.Position | capSection.Curve3D.PointAt(0.5)) ? nurbsRail.Vertex1.Position : nurbsRail.Vertex2.Position;
                        if (!gav(nurbsSupport, context.source, context.stripe, capSection.Curve3D, capRailStart, railEnd, nurbsRail, out IxviToFilletStripeData capStripe, out ICurve capAxis, out GeoPoint capAnchor, out capState.capReason, null, null, null))
                        {
                            WriteTrace("open rolling cap stripe rejected: " + capState.capReason);
                            return false;
                        }

                        if (!RollingBallOpenEndCap.TryCreate(otherSupport, context.terminal, railEnd, capAnchor, radius, out capState.cap, out Edge capSupportEdge, out Edge capTerminalEdge, out Edge capOpenEdge, out GeoPoint setbackPoint, out capState.capReason))
                        {
                            WriteTrace("open rolling cap rejected: " + capState.capReason);
                            return false;
                        }

                        // Both cap boundary edges must pass gim. The second check is skipped when
                        // the first fails, and capState.capReason carries the message.
                        if (!context.gim(capSupportEdge, otherSupport, ref capState) || !context.gim(capTerminalEdge, context.terminal, ref capState))
                        {
                            WriteTrace("open rolling cap boundary rejected: " + capState.capReason);
                            return false;
                        }

                        Edge capFarSection = ReferenceEquals(capSection, context.stripe.SectionEdge1) ? context.stripe.SectionEdge2 : context.stripe.SectionEdge1;
                        Edge capTrimmedFarSection = ReferenceEquals(capSection, context.stripe.SectionEdge1) ? capStripe.SectionEdge2 : capStripe.SectionEdge1;
                        // The far section keeps its tangential pairing, moved to the trimmed
                        // stripe's matching section with the new stripe face as its second face.
                        if (tangentialIntersectionEdges.TryGetValue(capFarSection, out Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> capFarFaces))
                        {
                            tangentialIntersectionEdges.Remove(capFarSection);
                            tangentialIntersectionEdges[capTrimmedFarSection] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(capFarFaces.Item1, capStripe.StripeFace);
                        }

                        tangentialIntersectionEdges.Remove(context.stripe.TangentRailOnSupport1);
                        tangentialIntersectionEdges.Remove(context.stripe.TangentRailOnSupport2);
                        tangentialIntersectionEdges[capStripe.TangentRailOnSupport1] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(capStripe.Support1, capStripe.StripeFace);
                        tangentialIntersectionEdges[capStripe.TangentRailOnSupport2] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(capStripe.Support2, capStripe.StripeFace);
                        // The stripe records are replaced, the cap is added to fillets, and
                        // setback points are stored per support and endpoint: the cap's setback
                        // point for the other support, and railEnd for the NURBS support.
                        filletStripes[context.source] = capStripe;
                        rawFillets[context.source] = Tuple.Create<ICurve, RalveLin.GeoObject.Face>(capStripe.AxisCurve, capStripe.StripeFace);
                        fillets.Add(capState.cap);
                        rollingSetbackPoints[(otherSupport, context.endpoint)] = setbackPoint;
                        rollingSetbackPoints[(nurbsSupport, context.endpoint)] = railEnd;
                        WriteTrace("open rolling cap exact end created");
                        return true;
                    }

                    // The section at the endpoint defaults to the vertex mapping. For a linear
                    // stripe it is chosen geometrically just below.
                    trimState.oldSection = ReferenceEquals(context.endpoint, context.source.Vertex1) ? context.stripe.SectionEdge1 : context.stripe.SectionEdge2;
                    if (context.linearStripe)
                    {
                        // This picks the section whose midpoint lies closer, along the axis, to
                        // the axis end at this endpoint. For an axis from x=0 to x=10 and the
                        // endpoint at Vertex1, midpoints at x=0.1 and x=9.9 give 0.1 and 9.9, so
                        // the first section is used.
                        GeoPoint axisEnd = ReferenceEquals(context.endpoint, context.source.Vertex1) ? context.stripe.AxisCurve.StartPoint : context.stripe.AxisCurve.EndPoint;
                        GeoVector axisDirection = (context.stripe.AxisCurve.EndPoint - context.stripe.AxisCurve.StartPoint).Normalized;
                        double distance1 = Math.Abs((context.stripe.SectionEdge1.Curve3D.PointAt(0.5) - axisEnd) * axisDirection);
                        double distance2 = Math.Abs((context.stripe.SectionEdge2.Curve3D.PointAt(0.5) - axisEnd) * axisDirection);
                        trimState.oldSection = distance1 <= distance2 ? context.stripe.SectionEdge1 : context.stripe.SectionEdge2;
                    }

                    // The trimmed rail starts at whichever vertex of the first support rail has
                    // the smaller dar value.
                    GeoPoint railStart = dar(context.stripe.TangentRailOnSupport1.Vertex1.Position, ref trimState) < dar(context.stripe.TangentRailOnSupport1.Vertex2.Position, ref trimState) ? context.stripe.TangentRailOnSupport1.Vertex1.Position : context.stripe.TangentRailOnSupport1.Vertex2.Position;
                    // gav builds the trimmed stripe from the old section, the rail start and both
                    // rail points found at the terminal, plus the terminal face; on failure it
                    // returns a reason for the trace.
                    if (!gav(context.stripe.Support1, context.source, context.stripe, trimState.oldSection.Curve3D, railStart, railPoint1, context.stripe.TangentRailOnSupport1, out IxviToFilletStripeData trimmed, out ICurve trimmedAxis, out GeoPoint trimmedAnchor, out string reason, railPoint1, railPoint2, context.terminal))
                    {
                        WriteTrace("curved open terminal rejected: " + reason);
                        return false;
                    }

                    // Old and new sections are matched by position: whichever of SectionEdge1/2
                    // was at the terminal maps to the same slot in the trimmed stripe.
                    Edge terminalSection = ReferenceEquals(trimState.oldSection, context.stripe.SectionEdge1) ? trimmed.SectionEdge1 : trimmed.SectionEdge2;
                    Edge farSection = ReferenceEquals(trimState.oldSection, context.stripe.SectionEdge1) ? context.stripe.SectionEdge2 : context.stripe.SectionEdge1;
                    Edge trimmedFarSection = ReferenceEquals(trimState.oldSection, context.stripe.SectionEdge1) ? trimmed.SectionEdge2 : trimmed.SectionEdge1;
                    if (tangentialIntersectionEdges.TryGetValue(farSection, out Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face> farFaces))
                    {
                        tangentialIntersectionEdges.Remove(farSection);
                        tangentialIntersectionEdges[trimmedFarSection] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(farFaces.Item1, trimmed.StripeFace);
                    }

                    tangentialIntersectionEdges.Remove(context.stripe.TangentRailOnSupport1);
                    tangentialIntersectionEdges.Remove(context.stripe.TangentRailOnSupport2);
                    tangentialIntersectionEdges[trimmed.TangentRailOnSupport1] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(trimmed.Support1, trimmed.StripeFace);
                    tangentialIntersectionEdges[trimmed.TangentRailOnSupport2] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(trimmed.Support2, trimmed.StripeFace);
                    // The new terminal section is registered as a tangential edge between the
                    // terminal face and the trimmed stripe face.
                    tangentialIntersectionEdges[terminalSection] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(context.terminal, trimmed.StripeFace);
                    filletStripes[context.source] = trimmed;
                    rawFillets[context.source] = Tuple.Create<ICurve, RalveLin.GeoObject.Face>(trimmed.AxisCurve, trimmed.StripeFace);
                    WriteTrace("curved open terminal trimmed on exact intersection");
                    return true;
                }
                catch (Exception ex)
                {
                    // Exceptions from any step, including gij outside the filtered case, end the
                    // trim with false and a trace line.
                    WriteTrace("curved open terminal exception: " + ex.Message);
                    return false;
                }
            }

            /// <summary>
            /// Replaces a section edge's 3D curve with its stripe-face pcurve lifted onto the
            /// stripe surface. This happens only when the current curve's ends miss the edge's
            /// vertices and the lifted curve hits them within tolerance. Missing curves, vertices
            /// or surface leave the edge untouched.
            /// </summary>
            internal void LiftPairedSectionCurve(Edge section, RalveLin.GeoObject.Face stripeFace)
            {
                if (section?.Curve3D == null || stripeFace?.Surface == null || section.Vertex1 == null || section.Vertex2 == null)
                {
                    return;
                }

                // The tolerance is radius·5e-6 with a floor of 5e-6; for example, radius 4 gives
                // 2e-5, and any radius up to 1 gives 5e-6.
                double tolerance = Math.Max(Math.Abs(radius) * 5e-06, 5e-06);
                // The error is the worse endpoint gap under the better of the two orientations, so
                // a curve that runs backwards but sits on the vertices counts as accurate.
                double currentError = Math.Min(Math.Max(section.Curve3D.StartPoint | section.Vertex1.Position, section.Curve3D.EndPoint | section.Vertex2.Position), Math.Max(section.Curve3D.StartPoint | section.Vertex2.Position, section.Curve3D.EndPoint | section.Vertex1.Position));
                if (currentError <= tolerance)
                {
                    return;
                }

                // Exceptions in the lift are swallowed and leave the section curve as it was.
                try
                {
                    ICurve2D pcurve = section.Curve2D(stripeFace)?.Clone();
                    if (pcurve == null)
                    {
                        return;
                    }

                    ICurve lifted = new SurfaceCurve(stripeFace.Surface, pcurve);
                    double forwardError = Math.Max(lifted.StartPoint | section.Vertex1.Position, lifted.EndPoint | section.Vertex2.Position);
                    double backwardError = Math.Max(lifted.StartPoint | section.Vertex2.Position, lifted.EndPoint | section.Vertex1.Position);
                    // The lifted curve is reversed when that matches the vertex order better, and
                    // the smaller error is kept for the test below.
                    if (backwardError < forwardError)
                    {
                        lifted.Reverse();
                        forwardError = backwardError;
                    }

                    // The replacement is only made when the lifted curve fits within the
                    // tolerance; a worse fit leaves the old curve in place.
                    if (forwardError <= tolerance)
                    {
                        section.Curve3D = lifted;
                        WriteTrace("paired stripe section curve lifted from final stripe surface error=" + currentError.ToString("G17") + "->" + forwardError.ToString("G17"));
                    }
                }
                catch
                {
                }
            }

            /// <summary>
            /// Finds a 3D section curve on rollingFace whose points lie at distance radius from
            /// center. It tries, in order: a curve rebuilt at the stripe's recorded station for a
            /// non-corner junction, which may also move center; the section edge mapped from
            /// sourceVertex; and the best-fitting candidate edge. It returns null when even the
            /// best candidate misses by more than ten times the selection tolerance.
            /// </summary>
            internal ICurve FindRollingJunctionSection(Edge sourceEdge, RalveLin.GeoObject.Face rollingFace, ref GeoPoint center, Vertex sourceVertex, ref CornerTopologyScope topology)
            {
                ICurve best = null;
                double bestResidual = double.MaxValue;
                IEnumerable<Edge> candidates = rollingFace.Edges;
                IxviToFilletStripeData stripe;
                // The stripe record counts only when it belongs to this very face and has both
                // section edges. The candidates then shrink to those two edges.
                if (sourceEdge != null && filletStripes.TryGetValue(sourceEdge, out stripe) && ReferenceEquals(stripe.StripeFace, rollingFace) && stripe.SectionEdge1 != null && stripe.SectionEdge2 != null)
                {
                    candidates = new Edge[] { stripe.SectionEdge1, stripe.SectionEdge2 };
                    // The non-short-circuit | still calls gaa when the topology flag is already
                    // set; either one marks a corner junction.
                    bool cornerJunction = gaa(sourceEdge, sourceVertex) | topology.moreThreeCornerTopology;
                    // Station stays NaN when sourceVertex is neither end of sourceEdge, and NaN
                    // fails the interior test below.
                    double station = double.NaN;
                    if (ReferenceEquals(sourceEdge.Vertex1, sourceVertex))
                    {
                        station = stripe.SourceAxisStartParameter;
                    }
                    else if (ReferenceEquals(sourceEdge.Vertex2, sourceVertex))
                    {
                        station = stripe.SourceAxisEndParameter;
                    }

                    double margin = 1e-10;
                    // Only stations strictly inside (0,1), at least 1e-10 from each end, are
                    // rebuilt; stations at the ends use the mapped or candidate sections.
                    if (!cornerJunction && double.IsFinite(station) && station > margin && station < 1.0 - margin)
                    {
                        ICurve rebuilt = null;
                        GeoPoint stationCenter = center;
                        string origin = "none";
                        try
                        {
                            stationCenter = stripe.AxisCurve.PointAt(station);
                            ICurve2D pcurve1 = stripe.SectionPCurve1 ?? stripe.SectionEdge1.Curve2D(rollingFace);
                            ICurve2D pcurve2 = stripe.SectionPCurve2 ?? stripe.SectionEdge2.Curve2D(rollingFace);
                            if (pcurve1 != null && pcurve2 != null)
                            {
                                GeoPoint axisStart = stripe.AxisCurve.StartPoint;
                                GeoPoint axisEnd = stripe.AxisCurve.EndPoint;
                                // These sums test which section sits at the axis start, using the
                                // distance-from-radius residual. The pcurves are swapped when the
                                // crossed pairing fits better.
                                double directIncidence = SectionRadiusResidual(stripe.SectionEdge1, axisStart) + SectionRadiusResidual(stripe.SectionEdge2, axisEnd);
                                double swappedIncidence = SectionRadiusResidual(stripe.SectionEdge1, axisEnd) + SectionRadiusResidual(stripe.SectionEdge2, axisStart);
                                if (swappedIncidence < directIncidence)
                                {
                                    ICurve2D swap = pcurve1;
                                    pcurve1 = pcurve2;
                                    pcurve2 = swap;
                                }

                                WriteTrace("source-section incidence=" + directIncidence.ToString("G17") + "/" + swappedIncidence.ToString("G17"));
                                WriteTrace("source-section axis=" + stripe.AxisCurve.StartPoint.ToString() + "->" + stripe.AxisCurve.EndPoint.ToString());
                                WriteTrace("source-section center=" + stationCenter.ToString());
                                WriteTrace("source-section p1=" + pcurve1.StartPoint.ToString() + "->" + pcurve1.EndPoint.ToString());
                                WriteTrace("source-section p2=" + pcurve2.StartPoint.ToString() + "->" + pcurve2.EndPoint.ToString());
                                GeoPoint2D start1 = pcurve1.StartPoint;
                                GeoPoint2D end1 = pcurve1.EndPoint;
                                GeoPoint2D start2 = pcurve2.StartPoint;
                                GeoPoint2D end2 = pcurve2.EndPoint;
                                // The second pcurve's endpoints are swapped when that pairs them
                                // better with the first, so interpolation joins matching ends.
                                double sameOrder = (start1 | start2) + (end1 | end2);
                                double crossOrder = (start1 | end2) + (end1 | start2);
                                if (crossOrder < sameOrder)
                                {
                                    GeoPoint2D swapPoint = start2;
                                    start2 = end2;
                                    end2 = swapPoint;
                                }

                                // The endpoints of the station curve are linear blends of the two
                                // sections in uv. For example, station 0.25 with start1 (0,0) and
                                // start2 (0,4) gives from (0,1).
                                GeoPoint2D from = new GeoPoint2D(start1.x + station * (start2.x - start1.x), start1.y + station * (start2.y - start1.y));
                                GeoPoint2D to = new GeoPoint2D(end1.x + station * (end2.x - end1.x), end1.y + station * (end2.y - end1.y));
                                double du = Math.Abs(to.x - from.x);
                                double dv = Math.Abs(to.y - from.y);
                                // A span with nearly no change in v becomes a fixed-v curve, and
                                // one with none in u a fixed-u curve. Otherwise a uv line is
                                // mapped to 3D.
                                double flatTolerance = Math.Max(1e-12, Math.Max(du, dv) * 1e-10);
                                if (dv <= flatTolerance)
                                {
                                    rebuilt = rollingFace.Surface.FixedV(0.5 * (from.y + to.y), from.x, to.x);
                                    origin = "recorded-fixed-v";
                                }
                                else if (du <= flatTolerance)
                                {
                                    rebuilt = rollingFace.Surface.FixedU(0.5 * (from.x + to.x), from.y, to.y);
                                    origin = "recorded-fixed-u";
                                }
                                else
                                {
                                    rebuilt = rollingFace.Surface.Make3dCurve(new Line2D(from, to));
                                    origin = "recorded-line";
                                }

                                if (rebuilt != null)
                                {
                                    WriteTrace("source-section rebuilt=" + rebuilt.StartPoint.ToString() + "->" + rebuilt.EndPoint.ToString());
                                }
                            }

                            // Without usable pcurves, a swept surface gives a fixed-v curve at the
                            // station, with the center taken from its along-curve.
                            if (rebuilt == null)
                            {
                                GeneralSweptCurve swept = rollingFace.Surface as GeneralSweptCurve;
                                if (swept != null)
                                {
                                    rebuilt = swept.FixedV(station, 0.0, 1.0);
                                    stationCenter = swept.AlongCurve.PointAt(station);
                                    origin = "swept-fixed-v";
                                }
                            }
                        }
                        catch
                        {
                            // Exceptions only drop the rebuilt curve; the mapped-section path
                            // still runs.
                            rebuilt = null;
                        }

                        if (rebuilt != null)
                        {
                            double stationResidual = 0.0;
                            // Five samples at parameters 0, 0.25, ..., 1 measure the worst
                            // departure from the radius about the station center.
                            for (int i = 0; i <= 4; i++)
                            {
                                stationResidual = Math.Max(stationResidual, Math.Abs((rebuilt.PointAt(i / 4.0) | stationCenter) - radius));
                            }

                            // For example, radius 3 gives a tolerance of 3e-5 unless
                            // Precision.eps·1000 is larger, so residuals up to 3e-4 are accepted.
                            double stationTolerance = Math.Max(Math.Abs(radius) * 1e-05, Precision.eps * 1000.0);
                            WriteTrace("source-section residual=" + stationResidual.ToString("G17") + " tolerance=" + stationTolerance.ToString("G17"));
                            WriteTrace("rolling junction source-station section=" + station.ToString("G17") + " source=" + origin + " residual=" + stationResidual.ToString("G17") + " centerDelta=" + (stationCenter | center).ToString("G17") + " endpoints=" + rebuilt.StartPoint.ToString() + " -> " + rebuilt.EndPoint.ToString());
                            if (stationResidual <= stationTolerance * 10.0)
                            {
                                // Center is updated only when the rebuilt curve is accepted;
                                // callers see the station center through the ref parameter.
                                center = stationCenter;
                                return rebuilt;
                            }
                        }
                    }

                    // The mapped section is measured against the unchanged center and uses the
                    // same tenfold tolerance as the rebuild.
                    Edge mapped = null;
                    if (ReferenceEquals(sourceEdge.Vertex1, sourceVertex))
                    {
                        mapped = stripe.SectionEdge1;
                    }
                    else if (ReferenceEquals(sourceEdge.Vertex2, sourceVertex))
                    {
                        mapped = stripe.SectionEdge2;
                    }

                    if (mapped?.Curve3D != null)
                    {
                        double mappedResidual = 0.0;
                        for (int i = 0; i <= 4; i++)
                        {
                            mappedResidual = Math.Max(mappedResidual, Math.Abs((mapped.Curve3D.PointAt(i / 4.0) | center) - radius));
                        }

                        double mappedTolerance = Math.Max(Math.Abs(radius) * 1e-05, Precision.eps * 1000.0);
                        WriteTrace("rolling junction mapped section=" + (ReferenceEquals(mapped, stripe.SectionEdge1) ? "start" : "end") + " residual=" + mappedResidual.ToString("G17"));
                        if (mappedResidual <= mappedTolerance * 10.0)
                        {
                            return mapped.Curve3D;
                        }
                    }
                }

                // Without a matching stripe record, every edge of rollingFace is a candidate;
                // otherwise only the two section edges are.
                foreach (Edge candidate in candidates)
                {
                    if (candidate?.Curve3D != null)
                    {
                        double residual = 0.0;
                        for (int i = 0; i <= 4; i++)
                        {
                            residual = Math.Max(residual, Math.Abs((candidate.Curve3D.PointAt(i / 4.0) | center) - radius));
                        }

                        if (residual < bestResidual)
                        {
                            bestResidual = residual;
                            best = candidate.Curve3D;
                        }
                    }
                }

                double selectionTolerance = Math.Max(Math.Abs(radius) * 1e-05, Precision.eps * 1000.0);
                WriteTrace("rolling junction section selected residual=" + bestResidual.ToString("G17") + " curve=" + (best?.GetType().Name ?? "null"));
                // If no candidate had a curve, bestResidual stays double.MaxValue and the negated
                // comparison returns null; a NaN residual is rejected the same way.
                if (!(bestResidual <= selectionTolerance * 10.0))
                {
                    return null;
                }

                return best;
            }

            /// <summary>
            /// Returns the largest departure from radius of five evenly spaced curve points around
            /// axisPoint. A missing curve returns double.MaxValue, so it loses every comparison.
            /// </summary>
            internal double SectionRadiusResidual(Edge sectionEdge, GeoPoint axisPoint)
            {
                if (sectionEdge?.Curve3D == null)
                {
                    return double.MaxValue;
                }

                double residual = 0.0;
                for (int i = 0; i <= 4; i++)
                {
                    residual = Math.Max(residual, Math.Abs((sectionEdge.Curve3D.PointAt(i / 4.0) | axisPoint) - radius));
                }

                return residual;
            }

            /// <summary>
            /// Returns a copy of the original section curve at sourceVertex, made through
            /// CloneModified with the identity. The stripe record is tried first (Vertex1 gives
            /// SectionEdge1, any other vertex SectionEdge2), then the collapsed mixed-direction map
            /// keyed by edge and vertex. It returns null when neither has a curve.
            /// </summary>
            internal ICurve CloneOriginalSection(Edge sourceEdge, Vertex sourceVertex)
            {
                IxviToFilletStripeData stripe;
                ICurve collapsedSection;
                if (filletStripes.TryGetValue(sourceEdge, out stripe))
                {
                    Edge section = ReferenceEquals(sourceEdge.Vertex1, sourceVertex) ? stripe.SectionEdge1 : stripe.SectionEdge2;
                    if (section?.Curve3D != null)
                    {
                        return section.Curve3D.CloneModified(ModOp.Identity);
                    }
                }

                if (collapsedMixedDirectionOriginalSections.TryGetValue(new Tuple<Edge, Vertex>(sourceEdge, sourceVertex), out collapsedSection))
                {
                    return collapsedSection.CloneModified(ModOp.Identity);
                }

                return null;
            }

            /// <summary>
            /// The face's surface must be an ICylinder, or the cast throws. Both radii are taken as
            /// absolute values, so a cylinder radius of -2 against a fillet radius of 2 gives 0.
            /// </summary>
            internal double CylinderRadiusDeviation(RalveLin.GeoObject.Face face)
            {
                return Math.Abs(Math.Abs(((ICylinder)face.Surface).Radius) - Math.Abs(radius));
            }

            /// <summary>
            /// Appends the midpoint of the section curve's vertical extent to the list for
            /// sourceEdge, creating the list on first use. Repeated calls add duplicates rather
            /// than replacing them.
            /// </summary>
            internal void RecordTrihedralJunctionParameter(Edge sourceEdge, ICurve2D sectionCurve)
            {
                List<double> parameters;
                if (!trihedralJunctionAxialParameters.TryGetValue(sourceEdge, out parameters))
                {
                    trihedralJunctionAxialParameters[sourceEdge] = parameters = new List<double>();
                }

                BoundingRect extent = sectionCurve.GetExtent();
                parameters.Add(0.5 * (extent.Bottom + extent.Top));
            }

            /// <summary>
            /// Replaces a provisional edge of the fillet face with an exact intersection edge
            /// against the support face. The provisional curve must lie within 20 times the shared
            /// precision of the support surface. On success, the exact edge is registered as
            /// tangential between the support and the fillet.
            /// </summary>
            internal bool ReplaceTrihedralSharedBoundary(RalveLin.GeoObject.Face supportFace, RalveLin.GeoObject.Face filletFace, Edge provisionalEdge, ref SharedBoundaryPrecisionScope scope)
            {
                if (supportFace == null || filletFace == null || provisionalEdge?.Curve3D == null)
                {
                    return false;
                }

                double maxDistance = 0.0;
                for (int i = 0; i <= 4; i++)
                {
                    // Five sample points at parameters 0, 0.25, ..., 1 are measured; the farthest
                    // one decides whether the edge is close enough to the support surface.
                    maxDistance = Math.Max(maxDistance, supportFace.Surface.GetDistance(provisionalEdge.Curve3D.PointAt(i / 4.0)));
                }

                if (maxDistance > scope.sharedBoundaryPrecision * 20.0)
                {
                    return false;
                }

                Edge exact;
                string reason;
                // Trace messages from edge creation go through WriteTrace, and a null reason is
                // reported as an edge creation failure.
                if (!BRepOffsetTrim.TryCreateSharedIntersectionEdge(provisionalEdge, filletFace, supportFace, scope.sharedBoundaryPrecision, new Action<string>(WriteTrace), out exact, out reason))
                {
                    WriteTrace("trihedral stripe shared boundary rejected: " + (reason ?? "edge creation failed"));
                    return false;
                }

                // The orientation is chosen from summed vertex distances, as in
                // ReplaceCollapsedSharedBoundary, before the known-direction replacement.
                double sameDirection = (provisionalEdge.Vertex1.Position | exact.Vertex1.Position) + (provisionalEdge.Vertex2.Position | exact.Vertex2.Position);
                double reversed = (provisionalEdge.Vertex1.Position | exact.Vertex2.Position) + (provisionalEdge.Vertex2.Position | exact.Vertex1.Position);
                if (!filletFace.ReplaceEdgeKnownDirection(provisionalEdge, exact, sameDirection <= reversed, true, scope.sharedBoundaryPrecision * 20.0, true, null, true))
                {
                    WriteTrace("trihedral stripe exact edge replacement failed");
                    return false;
                }

                // The exact edge is registered only after the replacement succeeds, with the
                // support face first and the fillet face second.
                tangentialIntersectionEdges[exact] = new Tuple<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(supportFace, filletFace);
                return true;
            }
        }
    }
}
