
/*
 * Builds a solid wall from this shell by offsetting it twice, by innerDist and by outerDist, and
 * closing the gap between the two offsets with rim faces along the open boundary. MakeThick
 * prepares this shell first: it orients it outward, splits periodic faces and recomputes vertices
 * and edges. It then creates the inner and outer offset shells, reverses the inner one and builds
 * the rims. Finally it tries a fixed cascade of solid builders and returns the first solid that
 * succeeds, or null. TryOrientAttachedThickRims and TryBuildTopologyPreservingAnalyticThickSolid
 * serve the analytic route. TryAddSmallPlanarOpenLoopFillFaces adds planar patches in the fallback
 * cascade. The thickIntersection fields are reset at every call, and thickForceSkipExpensiveBuild
 * decides which passes may run.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A collection of faces (a part of the boundary of a solid). In OCAS represents a connected shell of faces or a 
    /// face (in OCAS a non-hole face)
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Offsets a shell by innerDist and outerDist and returns them as different faces in a solid
        /// </summary>
        public Solid MakeThick(double innerDist, double outerDist)
        {
            // Both intersection-tracking fields are reset at the start of every call, so attempts
            // and rejected pairs from an earlier MakeThick call do not affect this one.
            thickIntersectionEdgeAttempts = 0;
            thickIntersectionRejectedPairs = new HashSet<string>();
            // The stopwatch starts here and is handed to every TryBuildThickSolidFromFaces call
            // below, so those builders see the time elapsed since the start of the whole
            // operation.
            Stopwatch stopWatch = Stopwatch.StartNew();
            TraceThick("MakeThick start inner=" + innerDist.ToString("R") + " outer=" + outerDist.ToString("R"));
            TraceThickStage("MakeThick start inner=" + innerDist.ToString("R") + " outer=" + outerDist.ToString("R"));
            // Equal distances would give a wall of zero thickness. The method returns null before
            // the orientation, splitting and recalculation steps run on this shell. The check
            // needs no particular order of arguments, because equality is symmetric.
            if (innerDist == outerDist) return null;
            AssertOutwardOrientation();
            TraceThick("MakeThick after orientation");

            SplitPeriodicFaces(); // we cannot make thick offsets with periodic faces 

            TraceThick("MakeThick after split periodic");
            // Vertices and edges are recomputed after splitting, so the open-edge queries, clones
            // and offsets below work on the split topology.
            RecalcVertices();
            RecalcEdges();
            TraceThick("MakeThick after recalc");

            // Swapping guarantees innerDist < outerDist, because the equal case has already
            // returned. For example, (2, -1) becomes inner = -1 and outer = 2. All later code
            // passes outerDist - innerDist as a strictly positive wall thickness.
            if (innerDist > outerDist)
            {
                double tmp = innerDist;
                innerDist = outerDist;
                outerDist = tmp;
            }
            // Maps each edge of this shell to its counterpart in the inner offset shell. It is
            // filled by Clone or GetRawOffset, or replaced by the analytic offset's own map. The
            // mapped-rim fallback reads it.
            Dictionary<Edge, Edge> inneredges = new Dictionary<Edge, Edge>();

            Dictionary<Edge, Edge> outeredges = new Dictionary<Edge, Edge>();
            // Set only when the analytic inward offset succeeds. It then selects a different inner
            // reversal, rim orientation and solid builder, and the builder's result is returned
            // with no fallbacks.
            bool useTopologyPreservingAnalyticOffset = false;
            // Collect open-edge history before the analytic topology is rebuilt.
            Edge[] sourceOpenBoundaryEdges = null;
            // Any exception while reading the open edges is treated as having none, and that turns
            // off the preserving mode below.
            try { sourceOpenBoundaryEdges = OpenEdgesExceptPoles; } catch { sourceOpenBoundaryEdges = null; }
            // True only when the source shell has at least one open boundary edge besides poles. A
            // closed source shell takes the plain raw-offset route with the open-edge connect
            // pass.
            bool preserveRawOffsetOpenEdges = sourceOpenBoundaryEdges != null && sourceOpenBoundaryEdges.Length > 0;
            if (preserveRawOffsetOpenEdges)
                TraceThick("MakeThick preserving raw offset boundary history open=" + sourceOpenBoundaryEdges.Length.ToString());

            Shell inner;
            // A zero distance needs no offset: the inner shell is a clone of this shell, and the
            // clone's edges are recorded in inneredges.
            if (innerDist == 0) inner = Clone(inneredges);
            else
            {
                // All three conditions must hold for the analytic route: the source has open
                // edges, the smaller distance is negative, and the analytic offset succeeds.
                // Otherwise, and also when the try returns false, the raw offset is used.
                if (preserveRawOffsetOpenEdges
                    && innerDist < 0.0
                    && TryGetTopologyPreservingAnalyticInwardOffset(
                        innerDist,
                        out Shell deterministicInner,
                        out Dictionary<Edge, Edge> deterministicInnerEdges))
                {
                    // The analytic offset supplies its own edge map, which replaces the empty
                    // dictionary, so the mapped-rim lookups below use its edges.
                    inner = deterministicInner;
                    inneredges = deterministicInnerEdges;
                    useTopologyPreservingAnalyticOffset = true;
                }
                else
                {
                    inner = GetRawOffset(innerDist, inneredges);
                }
            }


            // In these traces a face count of 0 and an open count of -1 mean that the shell, or
            // its face or open-edge array, is null.
            TraceThickStage("MakeThick inner offset returned faces=" + (inner?.Faces?.Length ?? 0).ToString() + " open=" + (inner?.OpenEdges?.Length ?? -1).ToString());


            TraceThick("MakeThick inner raw offset returned faces=" + (inner?.Faces?.Length ?? 0).ToString());
            // Raw offset surfaces can span a different period interval than the
            // original tube.  Do not allow this pre-boundary open-edge connect pass
            // to move a rim vertex by a whole V period and create long knife edges.
            // The later rim construction uses OpenEdgesExceptPoles plus the mapped
            // history, so we only leave the raw open-edge parametrization untouched.
            if (!preserveRawOffsetOpenEdges)
            {
                TraceThick("MakeThick inner raw offset open connect start");
                IxviToConnectRawOffsetOpenEdges(inner, innerDist);
                TraceThick("MakeThick inner raw offset open connect done");
            }
            else
            {
                TraceThick("MakeThick inner raw offset open connect skipped until rim construction");
            }
            TraceThick("MakeThick inner offset done faces=" + (inner?.Faces?.Length ?? 0).ToString() + " open=" + (inner?.OpenEdges?.Length ?? -1).ToString());
            TraceOpenEdgesForThick(inner);
            // The attempt budget is reset between the major stages (after the inner offset, after
            // the outer offset, and before the solid build), so each stage starts with a fresh
            // budget.
            ResetThickIntersectionAttemptBudget("MakeThick after inner offset");

            Shell outer;
            // The outer shell never takes the analytic route. It is either a clone when outerDist
            // is zero or a raw offset, and either way its edge map goes into outeredges.
            if (outerDist == 0) outer = Clone(outeredges);
            else outer = GetRawOffset(outerDist, outeredges);


            TraceThickStage("MakeThick outer offset returned faces=" + (outer?.Faces?.Length ?? 0).ToString() + " open=" + (outer?.OpenEdges?.Length ?? -1).ToString());

            TraceThick("MakeThick outer raw offset returned faces=" + (outer?.Faces?.Length ?? 0).ToString());
            if (!preserveRawOffsetOpenEdges)
            {
                TraceThick("MakeThick outer raw offset open connect start");
                IxviToConnectRawOffsetOpenEdges(outer, outerDist);
                TraceThick("MakeThick outer raw offset open connect done");
            }
            else
            {
                TraceThick("MakeThick outer raw offset open connect skipped until rim construction");
            }
            TraceThick("MakeThick outer offset done faces=" + (outer?.Faces?.Length ?? 0).ToString() + " open=" + (outer?.OpenEdges?.Length ?? -1).ToString());
            TraceOpenEdgesForThick(outer);
            ResetThickIntersectionAttemptBudget("MakeThick after outer offset");

            // The tolerance depends on the wall thickness and on both offset shells. It is reused
            // when mapped rim edges are resolved and in every TryBuildThickSolidFromFaces call.
            double thickConnectTolerance = IxviToGetThickConnectTolerance(outerDist - innerDist, inner, outer);
            TraceThick("MakeThick connect tolerance=" + thickConnectTolerance.ToString("R"));
            TraceThickStage("MakeThick connect tolerance=" + thickConnectTolerance.ToString("R"));
            TraceThickStage("MakeThick complex surface check inner start");
            bool innerHasComplexSurface = HasComplexThickSurfaces(inner);
            TraceThickStage("MakeThick complex surface check inner done=" + innerHasComplexSurface.ToString());
            TraceThickStage("MakeThick complex surface check outer start");
            bool outerHasComplexSurface = HasComplexThickSurfaces(outer);
            TraceThickStage("MakeThick complex surface check outer done=" + outerHasComplexSurface.ToString());
            // The expensive passes are skipped by default as soon as either offset shell contains
            // a complex surface. The block below can change this choice.
            bool skipExpensiveThickPasses = innerHasComplexSurface || outerHasComplexSurface;
            try
            {
                // The UI-safe scope flag takes priority. Only without it can the
                // IXVITO_THICK_ALLOW_EXPENSIVE variable, set to "1" or to "true" in any letter
                // case, turn the expensive passes back on. Any exception here is swallowed and
                // leaves the earlier decision unchanged.
                if (thickForceSkipExpensiveBuild == true)
                {
                    skipExpensiveThickPasses = true;
                    TraceThick("MakeThick expensive passes disabled by UI-safe scope");
                }
                else
                {
                    string diag = System.Environment.GetEnvironmentVariable("IXVITO_THICK_ALLOW_EXPENSIVE");
                    if (diag == "1" || string.Equals(diag, "true", StringComparison.OrdinalIgnoreCase))
                    {
                        skipExpensiveThickPasses = false;
                        TraceThick("MakeThick expensive passes enabled by env");
                    }
                }
            }
            catch { }
            TraceThickStage("MakeThick inner reverse start");
            // The source shell faces outward, so the outer offset faces away from the wall while
            // the inner offset faces into it. Reversing the inner shell makes both boundaries of
            // the wall face out of the material. On the analytic route each face is reversed
            // separately, which keeps the generated topology as built.
            if (useTopologyPreservingAnalyticOffset && inner.Faces != null)
            {
                // Preserve the generated W/rim/V neighbourhoods relation exactly.
                // Ask GeoObjectList not to consume the inherited safe-modification
                // scope or globally toggle shell consistency for this internal step.
                for (int fi = 0; fi < inner.Faces.Length; fi++)
                    inner.Faces[fi].ReverseOrientationFromValidatedTopology();
            }
            else
            {
                inner.ReverseOrientation();
            }
            TraceThickStage("MakeThick inner reverse done");
            TraceThick("MakeThick inner reversed faces=" + (inner?.Faces?.Length ?? 0).ToString() + " open=" + (inner?.OpenEdges?.Length ?? -1).ToString());
            TraceThickStage("MakeThick inner reversed");
            TraceOpenEdgesForThick(inner);

            // Both offsets are needed to form a wall. If either is null, the method goes straight
            // to the final null result.
            if (inner != null && outer != null)
            {
                TraceThick("MakeThick assembling");
                TraceThickStage("MakeThick assembling");
                List<Face> solidfaces = new List<Face>();
                solidfaces.AddRange(inner.Faces);
                solidfaces.AddRange(outer.Faces);

                // The rim sources are the boundary edges collected before offsetting. OpenEdges is
                // used only when that collection is null; an empty array is kept as it is.
                Edge[] openedges = sourceOpenBoundaryEdges ?? OpenEdges;
                // The axial corner-opening mode is considered only on the analytic route. It later
                // switches the mapped rim to planar corner faces and adds a strict closure check.
                bool axialAnalyticCornerOpening = useTopologyPreservingAnalyticOffset
                    && IsAxialAnalyticCornerOpening(Faces, openedges, innerDist);
                TraceOpenEdgesForThick(this);
                TraceMappedThickRimEdges("MakeThick mapped rim", openedges, outeredges, inneredges);
                // On a toroidal profiled offset, replace the mapped
                // rectangular rim by axial planar side faces.  Keep the normal
                // mapped rim tracing below for ordinary cylindrical faces.
                TraceThickStage("MakeThick planar rim start");
                // On the analytic route, the first toroidal face of the source, if there is one,
                // supplies the axis for axial planar rims.
                ToroidalSurface tubularSurfaceForRim = useTopologyPreservingAnalyticOffset
                    ? Faces.Select(f => f.Surface).OfType<ToroidalSurface>().FirstOrDefault()
                    : null;
                // Rim faces are built from the current open edges of the two offset shells, not
                // from the source map. The axial variant receives the normalized torus axis.
                List<Face> planarRim = tubularSurfaceForRim != null
                    ? MakeAxialPlanarThickRimFaces(outer.OpenEdgesExceptPoles, inner.OpenEdgesExceptPoles, tubularSurfaceForRim.Axis.Normalized)
                    : MakePlanarThickRimFaces(outer.OpenEdgesExceptPoles, inner.OpenEdgesExceptPoles);
                // If no planar rim could be made, a second attempt builds the rims on the outer
                // offset's plane and passes the positive wall thickness.
                if (planarRim == null || planarRim.Count == 0)
                {
                    TraceThickStage("MakeThick outer-plane rim start");
                    planarRim = MakePlanarThickRimFacesOnOuterPlane(outer.OpenEdgesExceptPoles, inner.OpenEdgesExceptPoles, Math.Abs(outerDist - innerDist));
                }
                TraceThick("MakeThick rim planar=" + (planarRim?.Count ?? 0).ToString());
                TraceThickStage("MakeThick rim planar=" + (planarRim?.Count ?? 0).ToString());
                if (planarRim != null && planarRim.Count > 0)
                {
                    // Only in these analytic cases are the planar rims oriented against their
                    // attached faces. If orientation fails, the whole MakeThick returns null
                    // instead of falling back.
                    if (useTopologyPreservingAnalyticOffset
                        && (tubularSurfaceForRim != null
                            || IsCoaxialConicalOpening(Faces, openedges)
                            || CylindricalPocketShellOffset.IsAxialSteppedSource(this)
                            || Faces.Any(f => f.Surface is CoonsBoundarySurface
                                          || f.Surface is NurbsSurface)))
                    {
                        // Cylindrical, angled conical and coaxial straight/conical
                        // zero-radius openings already have orientation-stable
                        // generated rim topology.  Normalizing its opposite
                        // coedges here changes the local surface normal and only
                        // exposes a later shell-candidate failure.  Preserve the
                        // rims after automatic validation while retaining the
                        // topology-preserving analytic route.
                        if (!TryOrientAttachedThickRims(planarRim))
                            return null;
                    }
                    // When planar rims exist, they replace the mapped-rim loop below completely.
                    solidfaces.AddRange(planarRim);
                }
                else
                {
                    TraceThick("MakeThick mapped rim fallback sourceOpenEdges=" + (openedges != null ? openedges.Length : 0).ToString());
                    // Fallback: preserve the old mapped-rim behaviour if planar side faces cannot be created.
                    Dictionary<string, Edge> thickConnectingEdges = new Dictionary<string, Edge>();
                    for (int i = 0; i < openedges.Length; i++)
                    {
                        TraceThickStage("MakeThick rim source[" + i.ToString() + "] start");
                        // A rim face is built for a source edge only when the edge has a
                        // counterpart in both offsets. Otherwise the edge is traced as skipped and
                        // that part of the rim stays open.
                        bool iediffentFrom = inneredges.TryGetValue(openedges[i], out Edge correspondingEdgeInner);
                        bool oediffentFrom = outeredges.TryGetValue(openedges[i], out Edge correspondingEdgeOuter);
                        TraceThick("MakeThick mapped rim source[" + i.ToString() + "] hasOuter=" + oediffentFrom.ToString() + " hasInner=" + iediffentFrom.ToString());
                        if (iediffentFrom && oediffentFrom)
                        {
                            if (!axialAnalyticCornerOpening)
                            {
                                // Outside corner mode, each mapped edge is resolved again against
                                // the current offset shell and the connect tolerance, so the rim
                                // attaches to the edge that is now on that shell's boundary.
                                correspondingEdgeOuter = ResolveCurrentMappedThickRimEdge(
                                    openedges[i], correspondingEdgeOuter, outer, outerDist,
                                    thickConnectTolerance, "MakeThick outer rim source[" + i.ToString() + "]");
                                correspondingEdgeInner = ResolveCurrentMappedThickRimEdge(
                                    openedges[i], correspondingEdgeInner, inner, innerDist,
                                    thickConnectTolerance, "MakeThick inner rim source[" + i.ToString() + "]");
                            }
                            // If either resolved edge is no longer a boundary edge, this source
                            // edge gets no rim face and the loop moves on.
                            if (!MappedThickRimEdgeIsCurrentBoundary(correspondingEdgeInner)
                                || !MappedThickRimEdgeIsCurrentBoundary(correspondingEdgeOuter))
                            {
                                TraceThick("MakeThick mapped rim skipped stale source edge index=" + i.ToString());
                                continue;
                            }
                            if (axialAnalyticCornerOpening)
                            {
                                // In corner mode, failing to build a single corner face makes the
                                // whole operation return null.
                                Face cornerFace = TryMakePlanarCornerThickRim(correspondingEdgeOuter, correspondingEdgeInner, thickConnectingEdges);
                                if (cornerFace == null) return null;
                                solidfaces.Add(cornerFace);
                                continue;
                            }
                            Vertex v1 = correspondingEdgeOuter.Vertex1;
                            Vertex v2 = correspondingEdgeOuter.Vertex2;
                            Vertex v3 = correspondingEdgeInner.Vertex1;
                            Vertex v4 = correspondingEdgeInner.Vertex2;

                            // The general connecting face is tried first. The planar and ruled
                            // constructions below run only when it returns null.
                            Face newface = MakeThickConnectingFace(correspondingEdgeOuter, correspondingEdgeInner, thickConnectingEdges);
                            if (newface != null)
                            {
                                solidfaces.Add(newface);
                                TraceThickStage("MakeThick rim source[" + i.ToString() + "] connected direct");
                            }
                            else
                            {
                                newface = Face.Construct();
                                Plane commPlane;
                                // If both offset edges lie in one plane, the rim is a planar
                                // four-sided face. Otherwise a ruled surface is spanned between
                                // them.
                                if (Curves.GetCommonPlane(correspondingEdgeInner.Curve3D, correspondingEdgeOuter.Curve3D, out commPlane))
                                {
                                    // both edges are in the same plane: very easy solution
                                    PlaneSurface planarSurface = new PlaneSurface(commPlane);
                                    ICurve2D e1 = planarSurface.GetProjectedCurve(correspondingEdgeOuter.Curve3D, 0.0);
                                    // Each projected edge is reversed when it runs forward on its
                                    // own face, because the rim must use it in the opposite
                                    // direction. The closing lines c1 and c2 then join e1's end to
                                    // e2's start and e2's end to e1's start, forming the loop e1,
                                    // c1, e2, c2.
                                    if (correspondingEdgeOuter.Forward(correspondingEdgeOuter.PrimaryFace)) e1.Reverse();
                                    ICurve2D e2 = planarSurface.GetProjectedCurve(correspondingEdgeInner.Curve3D, 0.0);
                                    if (correspondingEdgeInner.Forward(correspondingEdgeInner.PrimaryFace)) e2.Reverse();
                                    Line2D c1 = new Line2D(e1.EndPoint, e2.StartPoint);
                                    Line2D c2 = new Line2D(e2.EndPoint, e1.StartPoint);
                                    // we need to make sure that the border goes counter clock wise
                                    SimpleShape newShape;
                                    // A negative signed area means the loop runs clockwise in the
                                    // plane's parametrization. For example, a unit square
                                    // traversed clockwise gives -1. Reversing the plane's
                                    // orientation and mapping all four curves with the returned 2D
                                    // transformation turns the same loop counterclockwise, as a
                                    // SimpleShape border requires.
                                    double area = Border.SignedArea(new ICurve2D[] { e1, c1, e2, c2 });
                                    if (area < 0.0)
                                    {
                                        ModOp2D rev = planarSurface.ReverseOrientation();
                                        c1 = c1.GetModified(rev) as Line2D;
                                        c2 = c2.GetModified(rev) as Line2D;
                                        e1 = e1.GetModified(rev);
                                        e2 = e2.GetModified(rev);
                                        newShape = new SimpleShape(new Border(new ICurve2D[] { e1, c1, e2, c2 }));
                                    }
                                    else newShape = new SimpleShape(new Border(new ICurve2D[] { e1, c1, e2, c2 }));
                                    // A face that throws or fails its consistency check is
                                    // discarded, and the general connecting face is tried again.
                                    // If that also gives null, nothing is added for this source
                                    // edge.
                                    try
                                    {
                                        newface = Face.MakeFace(planarSurface, newShape);
                                        if (newface != null && !newface.CheckConsistency()) newface = null;
                                    }
                                    catch { newface = null; }
                                    if (newface == null)
                                        newface = MakeThickConnectingFace(correspondingEdgeOuter, correspondingEdgeInner, thickConnectingEdges);
                                    if (newface != null) solidfaces.Add(newface);
                                }
                                else
                                {
                                    // the border of the offsets do not lie in a common plane. 
                                    // Nevertheless they are curves in 3D space and the projections parallel to the z-axis
                                    // do not intersect each other
                                    // In this case I define a ruled surface built from the to edges, thus ensuring that the
                                    // new face builds a good connecting surface of minimalistic distance
                                    try
                                    {
                                        // Cloning the curves before the Reverse calls below keeps
                                        // the edges' own curves in their current direction.
                                        ICurve outerCurve = correspondingEdgeOuter.Curve3D.Clone();
                                        ICurve innerCurve = correspondingEdgeInner.Curve3D.Clone();
                                        // The outer curve is reversed when the edge runs backward
                                        // on its face, and the inner curve when it runs forward.
                                        // The ruled surface then has the outer curve at v = 0 and
                                        // the inner curve at v = 1.
                                        if (!correspondingEdgeOuter.Forward(correspondingEdgeOuter.PrimaryFace)) outerCurve.Reverse();
                                        if (correspondingEdgeInner.Forward(correspondingEdgeInner.PrimaryFace)) innerCurve.Reverse();
                                        RuledSurface ruledSurface = new RuledSurface(outerCurve, innerCurve);
                                        // the following SetSecondary methods appear in a strange order, but look at them: GetProjectedCurve depends
                                        // on the particular surface. They build the correct 2d curves to go with the edges
                                        correspondingEdgeOuter.SetSecondary(newface, new Line2D(new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0)), !correspondingEdgeOuter.Forward(correspondingEdgeOuter.PrimaryFace));
                                        correspondingEdgeInner.SetSecondary(newface, new Line2D(new GeoPoint2D(1.0, 1.0), new GeoPoint2D(0.0, 1.0)), !correspondingEdgeInner.Forward(correspondingEdgeInner.PrimaryFace));
                                        // The two straight closing edges lie on the parameter
                                        // lines u = 1 and u = 0. Together with the outer edge on v
                                        // = 0 and the inner edge on v = 1, they form the unit
                                        // square, traversed (0,0), (1,0), (1,1), (0,1).
                                        Edge e2 = new Edge(newface, Line.MakeLine(innerCurve.EndPoint, outerCurve.EndPoint), newface, new Line2D(new GeoPoint2D(1.0, 0.0), new GeoPoint2D(1.0, 1.0)), true);
                                        Edge e4 = new Edge(newface, Line.MakeLine(outerCurve.StartPoint, innerCurve.StartPoint), newface, new Line2D(new GeoPoint2D(0.0, 1.0), new GeoPoint2D(0.0, 0.0)), true);
                                        // The edge order and orientation are imposed as given, and
                                        // the face is then reversed so that the rim faces the same
                                        // way as the neighbouring offset faces.
                                        newface.Set(ruledSurface, new Edge[] { correspondingEdgeOuter, e2, correspondingEdgeInner, e4 }, null,false,true); // we want to enforce this orientation
                                        newface.ReverseOrientation();
                                    }
                                    catch { newface = MakeThickConnectingFace(correspondingEdgeOuter, correspondingEdgeInner, thickConnectingEdges); }
                                    if (newface != null) solidfaces.Add(newface);
                                }
                                TraceThickStage("MakeThick rim source[" + i.ToString() + "] done");
                            }
                        }
                        else
                        {
                            TraceThickStage("MakeThick rim source[" + i.ToString() + "] skipped missing parallel");
                        }
                    }
                }
                // In corner mode, every edge of every face must have a neighbour that traverses it
                // in the opposite direction. Any edge without a second face, or one used in the
                // same direction twice, rejects the result.
                if (axialAnalyticCornerOpening
                    && solidfaces.Any(face => face.AllEdges.Any(edge => edge.OtherFace(face) == null ||
                        edge.Forward(face) == edge.Forward(edge.OtherFace(face)))))
                {
                    return null;
                }

                List<Face> allfaces = new List<Face>(solidfaces);
                TraceThick("MakeThick faces before trim=" + allfaces.Count.ToString());
                TraceThickStage("MakeThick faces before trim=" + allfaces.Count.ToString());
                ResetThickIntersectionAttemptBudget("MakeThick before thick solid build");
                // On the analytic route, the strict builder's result is final, even when it is
                // null. None of the trimming or filling fallbacks below are tried.
                if (useTopologyPreservingAnalyticOffset)
                {
                    Solid strict = TryBuildTopologyPreservingAnalyticThickSolid(allfaces);
                    TraceThick("MakeThick analytic topology solid=" + (strict == null ? "null" : "ok"));
                    return strict;
                }
                TraceThickStage("MakeThick direct thick solid start");
                // The first attempt uses the offset and rim faces unchanged.
                Solid s = TryBuildThickSolidFromFaces(allfaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                TraceThickStage("MakeThick direct thick solid done=" + (s == null ? "null" : "ok"));
                if (s != null) return s;

                // With complex surfaces, a failed direct build ends the method: the trim, fill,
                // merge and sew fallbacks all need the expensive passes.
                if (skipExpensiveThickPasses)
                {
                    TraceThick("MakeThick complex offset requires face-local intersection and loop rebuild; legacy fallbacks skipped");
                    return null;
                }

                // The fallbacks run in a fixed order, and the first solid returned wins. The order
                // is: trim the planar overlaps, patch and trim again; fill open loops, then trim,
                // patch and trim again; imprint into the filled faces; the filled faces as they
                // are; the merged planar faces with and without imprinting; finally connect and
                // sew clones of the unfilled faces, then the robust closure.
                List<Face> trimmedFaces = TryTrimOverlappingCoplanarPlanarFaces(new List<Face>(solidfaces));
                TraceThick("MakeThick trim1=" + (trimmedFaces == null ? "null" : trimmedFaces.Count.ToString()));
                if (trimmedFaces != null)
                {
                    TraceThick("MakeThick trim1 patch start");
                    TryAddSmallPlanarBoundaryPatchFaces(trimmedFaces, outerDist - innerDist);
                    TraceThick("MakeThick trim1 patch done faces=" + trimmedFaces.Count.ToString());

                    // Patching adds faces, so the trim runs again over the enlarged list. If that
                    // second trim returns null, the list from the first trim is kept.
                    List<Face> trimmedAgain = TryTrimOverlappingCoplanarPlanarFaces(new List<Face>(trimmedFaces));
                    TraceThick("MakeThick retrim1=" + (trimmedAgain == null ? "null" : trimmedAgain.Count.ToString()));
                    if (trimmedAgain != null) trimmedFaces = trimmedAgain;

                    TraceThick("MakeThick build trim1 start");
                    Solid s1 = TryBuildThickSolidFromFaces(trimmedFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                    TraceThick("MakeThick build trim1 done=" + (s1 == null ? "null" : "ok"));
                    if (s1 != null) return s1;
                }

                List<Face> filledFaces = new List<Face>(solidfaces);
                // The small-loop fill runs both before and after the general planar fill, so open
                // loops left over or created by the planar fill get their own patches. Each call
                // appends to filledFaces in place.
                TryAddSmallPlanarOpenLoopFillFaces(filledFaces, outerDist - innerDist, true);
                TraceThick("MakeThick after small fill=" + filledFaces.Count.ToString());
                TryAddPlanarOpenLoopFillFaces(filledFaces, outerDist - innerDist);
                TraceThick("MakeThick after planar open fill=" + filledFaces.Count.ToString());
                TryAddSmallPlanarOpenLoopFillFaces(filledFaces, outerDist - innerDist, true);
                TraceThick("MakeThick after clipped small fill=" + filledFaces.Count.ToString());

                List<Face> trimmedFilledFaces = TryTrimOverlappingCoplanarPlanarFaces(new List<Face>(filledFaces));
                TraceThick("MakeThick trim2=" + (trimmedFilledFaces == null ? "null" : trimmedFilledFaces.Count.ToString()));
                if (trimmedFilledFaces != null)
                {
                    TryAddSmallPlanarBoundaryPatchFaces(trimmedFilledFaces, outerDist - innerDist);

                    List<Face> trimmedFilledAgain = TryTrimOverlappingCoplanarPlanarFaces(new List<Face>(trimmedFilledFaces));
                    TraceThick("MakeThick retrim2=" + (trimmedFilledAgain == null ? "null" : trimmedFilledAgain.Count.ToString()));
                    if (trimmedFilledAgain != null) trimmedFilledFaces = trimmedFilledAgain;

                    TraceThick("MakeThick build trim2 start");
                    Solid s2 = TryBuildThickSolidFromFaces(trimmedFilledFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                    TraceThick("MakeThick build trim2 done=" + (s2 == null ? "null" : "ok"));
                    if (s2 != null) return s2;
                }

                List<Face> imprintedFilledFaces = TryImprintOpenEdgesIntoPlanarFaces(filledFaces);
                TraceThick("MakeThick imprint filled=" + (imprintedFilledFaces == null ? "null" : imprintedFilledFaces.Count.ToString()));
                if (imprintedFilledFaces != null)
                {
                    Solid s3 = TryBuildThickSolidFromFaces(imprintedFilledFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                    TraceThick("MakeThick build imprint filled done=" + (s3 == null ? "null" : "ok"));
                    if (s3 != null) return s3;
                }

                TraceThick("MakeThick build direct filled start");
                Solid s4 = TryBuildThickSolidFromFaces(filledFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                TraceThick("MakeThick build direct filled done=" + (s4 == null ? "null" : "ok"));
                if (s4 != null) return s4;

                // The merge step works on the filled faces. Afterwards allfaces is set back to the
                // unfilled offset and rim faces for the final connect and sew passes.
                allfaces = filledFaces;

                List<Face> mergedPlanarFaces = TryMergeOverlappingCoplanarPlanarFaces(allfaces);
                TraceThick("MakeThick merge planar=" + (mergedPlanarFaces == null ? "null" : mergedPlanarFaces.Count.ToString()));
                if (mergedPlanarFaces != null)
                {
                    List<Face> imprintedMergedPlanarFaces = TryImprintOpenEdgesIntoPlanarFaces(mergedPlanarFaces);
                    if (imprintedMergedPlanarFaces != null)
                    {
                        Solid s41 = TryBuildThickSolidFromFaces(imprintedMergedPlanarFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                        if (s41 != null) return s41;
                    }

                    Solid s42 = TryBuildThickSolidFromFaces(mergedPlanarFaces, stopWatch, skipExpensiveThickPasses, thickConnectTolerance, outerDist - innerDist);
                    if (s42 != null) return s42;
                }

                allfaces = solidfaces;

                if (skipExpensiveThickPasses)
                {
                    TraceThick("MakeThick final connect skipped for complex surfaces");
                    return null;
                }

                List<Face> faceClones = new List<Face>();
                TraceThick("MakeThick final connect faces=" + allfaces.Count.ToString());
                // ConnectFaces and MakeShell work on clones, so TryMakeClosedThickSolid still
                // receives the faces as they were before the connect step.
                for (int i = 0; i < allfaces.Count; ++i) faceClones.Add(allfaces[i].Clone() as Face);
                Face[] facearr = faceClones.ToArray();
                ConnectFaces(facearr, Precision.eps, 0.0);
                try
                {
                    // A single shell built from all faces is accepted only if it is closed and
                    // consistent. Any exception moves on to sewing.
                    Shell shell = MakeShell(facearr);
                    Solid s2 = MakeSolidIfClosedAndConsistent(shell);
                    if (s2 != null) return s2;
                }
                catch { }
                try
                {
                    // Sewing may split the faces into several shells. The first one that forms a
                    // closed, consistent solid is returned.
                    List<Shell> shells = Make3D.SewFaces(facearr);
                    foreach (Shell sh in shells)
                    {
                        Solid s2 = MakeSolidIfClosedAndConsistent(sh);
                        if (s2 != null) return s2;
                    }
                }
                catch { }

                // This is the last attempt; it works on the unfilled faces, which ConnectFaces did
                // not change.
                Solid s5 = TryMakeClosedThickSolid(allfaces);
                TraceThick("MakeThick robust=" + (s5 == null ? "null" : "ok"));
                if (s5 != null) return s5;
            }
            TraceThick("MakeThick result null");
            return null;
        }

        /// <summary>
        /// Checks each rim by counting the attached neighbours that traverse a shared edge in the
        /// same direction (alreadyCoherent) and those that traverse it in the opposite direction
        /// (needsReverse). A rim with only same-direction neighbours is reversed. A rim with both
        /// kinds returns false. A rim with only opposite neighbours, or with no attached edges at
        /// all, is left unchanged. For example, a rim whose two attached edges both run the same
        /// way as their neighbours is reversed; one same and one opposite edge gives false. Rims
        /// handled before a false result keep any reversal already applied.
        /// </summary>
        private static bool TryOrientAttachedThickRims(List<Face> rims)
        {
            foreach (Face rim in rims)
            {
                int alreadyCoherent = 0, needsReverse = 0;
                foreach (Edge edge in rim.AllEdges)
                {
                    Face attached = edge.OtherFace(rim);
                    if (attached == null) continue;
                    if (edge.Forward(rim) == edge.Forward(attached)) alreadyCoherent++;
                    else needsReverse++;
                }
                if (alreadyCoherent > 0 && needsReverse > 0) return false;
                if (alreadyCoherent > 0) rim.ReverseOrientationFromValidatedTopology();
            }
            return true;
        }

        /// <summary>
        /// Accepts the analytic faces only if, unchanged apart from loop reordering, they already
        /// form a closed, consistent, manifold shell without planar overlaps and with a meaningful
        /// volume. Each face is cloned, its loops are checked and repaired if needed, and a shell
        /// is built without further connection. The shell must pass candidate validation before and
        /// after it is tagged and its volume is computed, and only then does it become a solid. Any
        /// failure or exception returns null.
        /// </summary>
        private static Solid TryBuildTopologyPreservingAnalyticThickSolid(List<Face> faces)
        {
            if (faces == null || faces.Count == 0) return null;
            Face[] cloned = CloneConsistentFaces(faces);
            if (cloned == null) return null;
            TraceThickStage("topology solid cloned loops begin");
            try
            {
                // The generated topology is already closed.  A dangling edge-vertex
                // connection pass here changes pole loop links and only exposes
                // zero/contaminated loops in strict validation.
                for (int faceIndex = 0; faceIndex < cloned.Length; faceIndex++)
                {
                    Face candidateFace = cloned[faceIndex];
                    BoundingCube extent = candidateFace.GetExtent(0.0);
                    // The loop tolerance scales with the face's extent but never drops below 1e-7
                    // of a unit size or below eps * 100. For example, a size of 500 gives 5e-5, a
                    // size of 0.2 is raised to 1 and gives 1e-7, and an empty extent also counts
                    // as size 1.
                    double loopTolerance = Math.Max(Precision.eps * 100.0, (extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0)) * 1e-7);
                    // Faces whose loops are already valid are not touched. Only failing faces get
                    // a repair attempt, and a single unrepairable face rejects the whole solid.
                    if (BRepFaceLoopValidator.ValidateFace(candidateFace, loopTolerance, out BRepFaceLoopValidationReport initialReport)) continue;
                    BRepFaceLoopValidationReport repairedReport = null;
                    bool repaired = TryRepairFaceLoopOrder(candidateFace) &&
                        BRepFaceLoopValidator.ValidateFace(candidateFace, loopTolerance, out repairedReport);
                    TraceThick("MakeThick topology-preserving cloned face[" + faceIndex.ToString() + "] loop repair=" + repaired.ToString() + " initial=" + initialReport.ToString() + (repaired ? string.Empty : " repaired=" + (repairedReport != null ? repairedReport.ToString() : null)));
                    if (!repaired) return null;
                }
                TraceThickStage("topology solid cloned loops end");
                Shell shell = MakeShell(cloned, false);
                int open = -1;
                // If the open-edge count cannot be read, open stays -1 and the shell is rejected
                // like a shell with open edges.
                try { open = shell?.OpenEdgesExceptPoles?.Length ?? -1; } catch { }
                TraceThick("MakeThick topology-preserving analytic shell faces=" + (shell?.Faces?.Length ?? -1).ToString() + " open=" + open.ToString());
                if (open != 0) TraceOpenEdgesForThick(shell);
                if (shell == null || open != 0) return null;
                TraceThickStage("topology solid consistency begin");
                bool consistent = shell.CheckConsistency();
                bool nonManifold = HasNonManifoldFaceBoundary(shell);
                bool planarOverlap = HasPlanarFaceOverlap(shell);
                TraceThick("MakeThick topology-preserving analytic shell consistent=" + consistent.ToString() + " nonManifold=" + nonManifold.ToString() + " planarOverlap=" + planarOverlap.ToString());
                if (!consistent || nonManifold || planarOverlap) return null;
                TraceThickStage("topology solid consistency end");
                double candidateTolerance = BRepOffsetTrim.CandidatePrecision(shell, Precision.eps * 100.0);
                if (!BRepOffsetTrim.ValidateShellCandidate(
                    shell, candidateTolerance,
                    "MakeThick topology-preserving analytic solid", TraceThick,
                    out _))
                    return null;
                // The marker is added before the volume and the final checks. If those fail, the
                // tagged shell is discarded along with the null result.
                shell.UserData.Add("RalveLin.MakeThick.TopologyPreservingAnalytic", true);
                TraceThickStage("topology solid volume begin");
                double diagnosticVolume = shell.Volume(Precision.eps);
                TraceThickStage("topology solid volume end");
                // The volume must be finite and larger than the cube of the candidate tolerance.
                // For example, a tolerance of 1e-4 requires an absolute volume above 1e-12.
                if (!double.IsFinite(diagnosticVolume) ||
                    Math.Abs(diagnosticVolume) <= candidateTolerance * candidateTolerance * candidateTolerance)
                    return null;
                if (!shell.CheckConsistency()) return null;
                if (!BRepOffsetTrim.ValidateShellCandidate(
                    shell, candidateTolerance,
                    "MakeThick topology-preserving analytic solid final", TraceThick,
                    out _))
                    return null;
                Solid result = Solid.Construct();
                result.SetShell(shell);
                TraceThick("MakeThick topology-preserving analytic solid diagnosticVolume=" + diagnosticVolume.ToString("R"));
                return result;
            }
            catch (Exception ex)
            {
                TraceThick("MakeThick topology-preserving analytic solid exception=" + ex.GetType().Name + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Runs up to three passes. Each pass clones and connects the current faces, collects the
        /// open edges, groups them into loops and adds a planar fill face for every loop that
        /// IsSmallOpenLoop accepts. Faces are appended directly to the caller's list, so each later
        /// pass sees the patches added before it. The loop stops early when no shell can be formed,
        /// no open edges remain, or a pass adds nothing. The return value is the total number of
        /// faces added; it is 0 for a null or empty list or a wall thickness no larger than eps.
        /// </summary>
        private static int TryAddSmallPlanarOpenLoopFillFaces(List<Face> allfaces, double wallThickness, bool clipExisting = true)
        {
            if (allfaces == null || allfaces.Count == 0 || wallThickness <= Precision.eps) return 0;
            int added = 0;
            for (int iter = 0; iter < 3; iter++)
            {
                // Working on clones keeps ConnectFaces from changing the faces in allfaces. Only
                // the fill faces created below are added to that list.
                Face[] workFaces = CloneConsistentFaces(allfaces);
                if (workFaces == null) break;
                Shell workShell;
                try
                {
                    ConnectFaces(workFaces, Precision.eps, 0.0);
                    workShell = MakeShell(workFaces);
                }
                catch { break; }
                if (workShell == null) break;
                Edge[] openEdges = workShell.OpenEdges;
                if (openEdges == null || openEdges.Length == 0) break;
                BoundingCube ext = workShell.GetExtent(0.0);
                // The geometric tolerance is 1e-7 of the shell's extent, with eps as the minimum.
                // For example, a size of 200 gives 2e-5.
                double extMaxSize = Math.Max(Precision.eps, ext.Size * 1e-7);
                List<ICurve[]> loops = GetSmallOpenEdgeCurveLoops(openEdges, extMaxSize, wallThickness);
                // If no loop qualifies as small, all open loops are collected instead, but each
                // one must still pass the IsSmallOpenLoop size check below.
                if (loops.Count == 0) loops = GetOpenEdgeCurveLoops(openEdges, extMaxSize);
                TraceThick("MakeThick small open loop candidates=" + loops.Count.ToString() + " open=" + openEdges.Length.ToString());
                int addedPass = 0;
                for (int j = 0; j < loops.Count; j++)
                {
                    if (!IsSmallOpenLoop(loops[j], wallThickness, extMaxSize))
                    {
                        TraceThick("MakeThick small open loop rejected size index=" + j.ToString() + " edges=" + loops[j].Length.ToString());
                        continue;
                    }
                    Face plane = MakePlanarFillFaceFromCurves(loops[j], extMaxSize);
                    if (plane == null)
                    {
                        TraceThick("MakeThick small open loop fill null index=" + j.ToString() + " edges=" + loops[j].Length.ToString());
                        continue;
                    }
                    // With clipping on, the fill face is cut against the original faces in
                    // allfaces, not against the clones, and it may be cut away entirely. With
                    // clipping off, it is added whole.
                    List<Face> fillFaces = clipExisting
                        ? MakePlanarFillFacesWithoutExistingOverlap(plane, allfaces, extMaxSize)
                        : new List<Face>() { plane };
                    if (fillFaces == null || fillFaces.Count == 0)
                    {
                        TraceThick("MakeThick small open loop clipped away index=" + j.ToString() + " edges=" + loops[j].Length.ToString());
                        continue;
                    }
                    for (int k = 0; k < fillFaces.Count; k++)
                    {
                        allfaces.Add(fillFaces[k]);
                        added++;
                        addedPass++;
                    }
                }
                // A pass that adds no face would repeat the same work, so the loop ends instead of
                // running all three passes.
                if (addedPass == 0) break;
            }
            return added;
        }
    }
}
