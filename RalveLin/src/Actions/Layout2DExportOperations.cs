/*
 * Flattens a layout into a new single-model project in paper coordinates. Paper-model objects and
 * detail annotations are copied as they are. Each visible patch's 3D model is projected through
 * the patch's projection, mapped onto paper by its placement scale and offset, and clipped to the
 * patch border; section views are first rebuilt leg by leg as cut models. Objects are dispatched
 * by type: blocks recurse, solids, shells and faces give their edges, curves are trimmed to clip
 * ranges, and texts and hatches take their own paths. Exact duplicates and overlaps among curves
 * are removed last, and Layout2DExportStatistics records the counts.
 */
using System;
using System.Collections.Generic;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Actions
{
    /// <summary>
    /// Counts gathered by one CreateProject call: the first three grow as objects are added, and
    /// the last three are set after cleanup. ProjectedAnnotationCount counts both kept texts and
    /// clipped hatches.
    /// </summary>
    public sealed class Layout2DExportStatistics
    {
        public int PaperObjectCount { get; internal set; }
        public int ProjectedCurveCount { get; internal set; }
        public int ProjectedAnnotationCount { get; internal set; }
        public int ExactDuplicateCount { get; internal set; }
        public int OverlapRemovedCurveCount { get; internal set; }
        public int ResultObjectCount { get; internal set; }

        internal void AddPaperObject() => this.PaperObjectCount++;
        internal void AddProjectedCurve() => this.ProjectedCurveCount++;
        internal void AddProjectedAnnotation() => this.ProjectedAnnotationCount++;
    }

    public static class Layout2DExportOperations
    {
        /// <summary>
        /// Smallest normalized parameter range of a clipped piece that is kept; also the margin for
        /// treating a range as the whole curve.
        /// </summary>
        private const double CurveParameterTolerance = 1e-10;
        /// <summary>
        /// Nesting limit for the recursive copy and dispatch methods, also reused as the sample
        /// count of ProjectCollapsedEllipse (parameters 1/32 to 31/32).
        /// </summary>
        private const int MaximumRecursionDepth = 32;
        /// <summary>The distance on the paper (mm) between the hatch lines of a section view's cut faces.</summary>
        private const double SectionHatchDistance = 3.0;

        public static Project CreateProject(LayoutView layoutView, out Layout2DExportStatistics statistics)
        {
            if (layoutView == null)
                throw new ArgumentNullException("layoutView");

            Layout layout = layoutView.Layout ?? throw new ArgumentException("The layout view has no layout.", "layoutView");
            statistics = new Layout2DExportStatistics();
            Project project = Project.CreateSimpleProject();
            Model target = project.GetActiveModel();
            target.Name = string.IsNullOrWhiteSpace(layout.Name) ? "Layout 2D" : layout.Name + " 2D";
            // The extent is the paper rectangle with zero height in z.
            target.Extent = new BoundingCube(0.0, layout.PaperWidth, 0.0, layout.PaperHeight, 0.0, 0.0);

            CopyPaperModel(layoutView, target, statistics);

            foreach (LayoutPatch patch in layout.Patches)
            {
                if (patch.ViewVisible)
                    AddPatch(layout, patch, target, statistics);
            }

            // Tolerance for the cleanup passes grows with paper size: a 420 x 297 sheet gives
            // 4.2e-7, unless Precision.eps is larger.
            double paperTolerance = Math.Max(Precision.eps, Math.Max(Math.Abs(layout.PaperWidth), Math.Abs(layout.PaperHeight)) * 1e-9);
            // Exact duplicates go first, so the overlap pass only sees one copy of each coinciding
            // curve.
            statistics.ExactDuplicateCount = RemoveExactCurveDuplicates(target, paperTolerance);
            statistics.OverlapRemovedCurveCount = RemoveMatchingCurveOverlaps(target, paperTolerance);
            // Runs only for objects that survived both removal passes, with the new project as
            // argument.
            foreach (IGeoObject go in target)
                go?.UpdateAttributes(project);
            statistics.ResultObjectCount = target.Count;
            project.IsModified = true;
            return project;
        }

        private static void CopyPaperModel(LayoutView layoutView, Model target, Layout2DExportStatistics statistics)
        {
            // Without a paper model the method returns before the detail annotations, so those are
            // skipped too.
            Model source = layoutView.Layout.PaperModel;
            if (source == null) return;
            foreach (IGeoObject paperObject in source)
                CopyPaperObject(paperObject, null, layoutView, target, statistics, 0);
            foreach (IGeoObject annotation in layoutView.GetDetailAnnotations())
                CopyPaperObject(annotation, null, layoutView, target, statistics, 0);
        }

        private static void CopyPaperObject(IGeoObject source, Layer inheritedLayer, LayoutView layoutView, Model target, Layout2DExportStatistics statistics, int depth)
        {
            // An object is dropped if it is hidden, hidden by the view's annotation settings,
            // nested deeper than the limit, or on a hidden layer; a null layer takes the one of
            // the enclosing block.
            if (source == null || !source.IsVisible || !layoutView.IsViewAnnotationVisible(source) || depth > MaximumRecursionDepth) return;
            Layer layer = source.Layer ?? inheritedLayer;
            if (layer != null && !layoutView.IsLayerVisible(layer)) return;

            // A hatch is always copied whole. Other blocks and block references are replaced by
            // their children, a reference through its flattened block, with the current layer
            // passed down.
            if (!(source is Hatch) && (source is Block || source is BlockRef))
            {
                IGeoObject candidate = source is BlockRef blockRef ? blockRef.Flattened : source;
                if (candidate is Block block)
                    for (int i = 0; i < block.Count; ++i) CopyPaperObject(block.Child(i), layer, layoutView, target, statistics, depth + 1);
                return;
            }

            try
            {
                IGeoObject clone = source.Clone();
                // Objects whose clone is missing or invalid, or whose copying throws, are left out
                // without a count.
                if (clone == null || !clone.HasValidData()) return;
                clone.CopyAttributes(source);
                // Attributes come from the source; only a missing layer is filled from the
                // enclosing block.
                if (clone.Layer == null) clone.Layer = layer;
                target.Add(clone);
                statistics.AddPaperObject();
            }
            catch { }
        }

        internal static void AddPatch(Layout layout, LayoutPatch patch, Model target, Layout2DExportStatistics statistics)
        {
            if (patch?.Model == null || patch.Projection == null) return;
            // Display units of the patch's model apply only inside this using block, which covers
            // the whole projection.
            using (Dimension.UseDisplayUnits(patch.Model))
            {
                patch.Projection.GetPlacement(out double scale, out double offsetX, out double offsetY);
                // A zero, tiny or non-finite scale leaves the patch out.
                if (!double.IsFinite(scale) || Math.Abs(scale) <= Precision.eps) return;

                // Detail views clip to their circle and others to their area; without either, the
                // whole paper rectangle is used.
                Border clipBorder = patch.IsDetailView
                    ? Border.MakeCircle(patch.DetailCenter, patch.DetailRadius)
                    : patch.Area;
                if (clipBorder == null) clipBorder = Border.MakeRectangle(new BoundingRect(0, 0, layout.PaperWidth, layout.PaperHeight));
                if (clipBorder == null) return;

                // Placement maps projected x to scale*x+offsetX and y likewise: with scale 0.01
                // and offsets (50, 30), the point (1000, 2000) lands at (60, 50). PaperTolerance
                // is at least 0.002; a side over 2000 raises it, e.g. 5000 gives 0.005.
                PatchContext context = new PatchContext
                {
                    Patch = patch,
                    ClipBorder = clipBorder,
                    Placement = new ModOp2D(scale, 0.0, offsetX, 0.0, scale, offsetY),
                    PaperTolerance = Math.Max(0.002, Math.Max(Math.Abs(layout.PaperWidth), Math.Abs(layout.PaperHeight)) * 1e-6)
                };

                // No section centers means an ordinary view, drawn once with the full clip border.
                if (patch.SectionCenters == null || patch.SectionCenters.Length == 0)
                {
                    AddPatchContent(context, target, statistics);
                    return;
                }
                // A section view: each leg of the cutting line shows, in its slice of the view, the
                // material beyond the leg's plane (seen as the arrows look), its cut faces hatched,
                // moved by the leg's slice transform.
                for (int leg = 0; leg < patch.SectionCenters.Length; leg++)
                {
                    // Each leg draws a new patch holding its sliced model, with the original
                    // projection and area and the display settings copied from the original.
                    LayoutPatch slice = new LayoutPatch(SectionSliceModel(patch, leg), patch.Projection, patch.Area);
                    slice.CopyDrawingViewDisplayFrom(patch);
                    // the outer slices reach to the frame, the inner ones end where the stored limits lie
                    BoundingRect strip = clipBorder.Extent;
                    // Slice limits are stored in projected units and mapped to paper with the
                    // placement's scale and the offset of the slicing axis.
                    double start = scale * patch.SectionSliceStarts[leg] + (patch.SectionSlicesAlongY ? offsetY : offsetX);
                    double end = scale * patch.SectionSliceEnds[leg] + (patch.SectionSlicesAlongY ? offsetY : offsetX);
                    if (patch.SectionSlicesAlongY)
                    {
                        // The first leg keeps the border's low edge and the last keeps its high
                        // edge; inner bounds are clamped to the border. With three legs along x,
                        // the middle strip spans from the smaller to the larger of its own two
                        // limits.
                        if (leg > 0) strip.Bottom = Math.Max(strip.Bottom, Math.Min(start, end));
                        if (leg < patch.SectionCenters.Length - 1) strip.Top = Math.Min(strip.Top, Math.Max(start, end));
                    }
                    else
                    {
                        if (leg > 0) strip.Left = Math.Max(strip.Left, Math.Min(start, end));
                        if (leg < patch.SectionCenters.Length - 1) strip.Right = Math.Min(strip.Right, Math.Max(start, end));
                    }
                    // Strips that end up empty after clamping are skipped.
                    if (strip.Width <= 0.0 || strip.Height <= 0.0) continue;
                    // A new context per leg shares placement and tolerance but starts with an
                    // empty set of used edges.
                    AddPatchContent(new PatchContext { Patch = slice, ClipBorder = Border.MakeRectangle(strip), Placement = context.Placement, PaperTolerance = context.PaperTolerance }, target, statistics);
                }
            }
        }

        /// <summary>
        /// Model objects come first. Silhouettes are added only in hidden-line display, skipping
        /// those on hidden layers, and go through the same curve path with the silhouette curve as
        /// its own attribute source.
        /// </summary>
        private static void AddPatchContent(PatchContext context, Model target, Layout2DExportStatistics statistics)
        {
            LayoutPatch patch = context.Patch;
            foreach (IGeoObject source in patch.Model)
                AddPatchObject(source, null, context, target, statistics, 0);
            if (patch.Projection.Display == Projection.DisplayMode.HiddenLines)
            {
                foreach (DrawingSilhouetteCurve silhouette in patch.GetDrawingSilhouettes())
                {
                    if (silhouette?.Curve == null || silhouette.Layer != null && !patch.IsLayerVisible(silhouette.Layer)) continue;
                    AddProjectedCurve(silhouette.Curve, silhouette.Curve as IGeoObject, silhouette.Layer, context, target, statistics);
                }
            }
        }

        /// <summary>
        /// The model of one leg of a section view: each solid cut at the leg's plane, keeping what lies on the side its
        /// normal points to, and its cut faces (the live section's caps) as hatches at the section's hatch angle, also inside
        /// blocks and block references; other objects as they are; all moved by the leg's slice transform.
        /// </summary>
        private static Model SectionSliceModel(LayoutPatch patch, int leg)
        {
            Plane cut = new Plane(patch.SectionCenters[leg], patch.SectionNormals[leg]);
            // Legs without a stored transform stay in place.
            ModOp move = patch.SectionSliceTransforms != null && leg < patch.SectionSliceTransforms.Length ? patch.SectionSliceTransforms[leg] : ModOp.Identity;
            // The box half-size is twice the model extent and at least 2, so it covers the whole
            // model on the removed side.
            double size = Math.Max(1.0, patch.Model.Extent.Size) * 2.0;
            // the material before the plane, which the cut takes away
            Solid removed = Make3D.MakeBox(cut.Location - size * cut.DirectionX - size * cut.DirectionY - size * cut.Normal, 2.0 * size * cut.DirectionX, 2.0 * size * cut.DirectionY, size * cut.Normal);
            // One hatch line per group, spaced SectionHatchDistance apart at the section's angle;
            // in parallel views AddProjectedHatch rebuilds the hatch on paper, so the spacing is
            // in paper units.
            HatchStyleTripleLines style = new HatchStyleTripleLines { LineCount = 1, GroupDistance = SectionHatchDistance, LineAngle = patch.SectionHatchAngle };
            Model result = new Model();
            foreach (IGeoObject go in patch.Model) result.Add(Slice(go));
            // The move is applied after slicing, so cuts and caps are computed in the model's own
            // coordinates.
            foreach (IGeoObject go in result) go.Modify(move);
            return result;

            // a block or a block reference as a new block of its children sliced, so that its layer is still passed on to them
            GeoObjectList Slice(IGeoObject go)
            {
                GeoObjectList sliced = new GeoObjectList();
                // Hidden objects yield an empty list and disappear from the slice.
                if (!go.IsVisible) return sliced;
                if (go is Block || go is BlockRef)
                {
                    // A reference is sliced through its flattened block; the copy keeps the name
                    // and attributes, and its children are sliced recursively.
                    Block source = go as Block ?? ((BlockRef)go).Flattened, block = Block.Construct();
                    block.Name = source.Name;
                    block.CopyAttributes(go);
                    foreach (IGeoObject child in source.Children) block.Add(Slice(child));
                    sliced.Add(block);
                    return sliced;
                }
                // Anything other than a solid is cloned unchanged.
                if (!(go is Solid solid))
                {
                    sliced.Add(go.Clone());
                    return sliced;
                }
                Solid[] kept;
                // If subtraction throws, the solid contributes no kept material, but its caps are
                // still added.
                try { kept = solid.Subtract(removed); }
                catch { kept = new Solid[0]; }
                foreach (Solid piece in kept)
                {
                    piece.CopyAttributes(solid);
                    sliced.Add(piece);
                }
                // Caps come from a model holding only a clone of this solid, so each solid gets
                // its own cut faces.
                Model single = new Model();
                single.Add(solid.Clone());
                foreach (Face cap in SectionPlaneIntersection.CreateLiveCaps(single, cut))
                {
                    // Each cap becomes a hatch on the cut plane with the solid's attributes.
                    Hatch hatch = Hatch.Construct();
                    hatch.Plane = cut;
                    hatch.CompoundShape = new CompoundShape(cap.Area);
                    hatch.HatchStyle = style;
                    hatch.CopyAttributes(solid);
                    sliced.Add(hatch);
                }
                return sliced;
            }
        }

        private static void AddPatchObject(IGeoObject source, Layer inheritedLayer, PatchContext context, Model target, Layout2DExportStatistics statistics, int depth)
        {
            // Objects are filtered as in the paper copy, with layer visibility taken from the
            // patch, then dispatched by type in the order below; the first matching test decides.
            if (source == null || !source.IsVisible || depth > MaximumRecursionDepth) return;
            Layer layer = source.Layer ?? inheritedLayer;
            if (layer != null && !context.Patch.IsLayerVisible(layer)) return;

            if (source is Hatch hatch)
            {
                // Hatch first projects its own outline and then intersects it with the patch clip.
                AddProjectedHatch(hatch, layer, context, target, statistics);
                return;
            }
            if (source is Text text)
            {
                AddProjectedText(text, layer, context, target, statistics);
                return;
            }
            if (source is BlockRef blockRef)
            {
                // A reference is followed through its flattened block one level deeper, and the
                // block's children inherit the current layer.
                AddPatchObject(blockRef.Flattened, layer, context, target, statistics, depth + 1);
                return;
            }
            if (source is Block block)
            {
                for (int i = 0; i < block.Count; ++i) AddPatchObject(block.Child(i), layer, context, target, statistics, depth + 1);
                return;
            }

            // Solids, shells and faces are drawn only through their edges.
            if (source is Solid solid)
            {
                AddEdges(solid.Edges, layer, context, target, statistics);
                return;
            }
            if (source is Shell shell)
            {
                AddEdges(shell.Edges, layer, context, target, statistics);
                return;
            }
            if (source is Face face)
            {
                AddEdges(face.AllEdges, layer, context, target, statistics);
                return;
            }
            if (source.UserData["RalveLin.Dimension.Filled"] != null && source.Owner == null && source is ICurve symbol && symbol.IsClosed && symbol.GetPlanarState() == PlanarState.Planar)
            {
                // a filled symbol of a dimension (an arrowhead) is filled here too, as the dimension paints it; the symbol
                // of an exploded dimension (a part of the drawing, with an owner) stays an outline, as the model shows it
                Hatch fill = Hatch.Construct();
                fill.Plane = symbol.GetPlane();
                fill.CompoundShape = new CompoundShape(new SimpleShape(new Border(symbol.GetProjectedCurve(fill.Plane))));
                fill.HatchStyle = new HatchStyleSolid();
                fill.CopyAttributes(source);
                AddProjectedHatch(fill, layer, context, target, statistics);
            }
            // Runs also after the fill above, so a filled arrowhead is exported as both a hatch
            // and an outline.
            if (source is ICurve curve)
            {
                AddProjectedCurve(curve, source, layer, context, target, statistics);
                return;
            }

            // Other types are decomposed and their parts dispatched one level deeper; a part that
            // is the object itself is skipped, since it would return here again.
            GeoObjectList derived = null;
            try { derived = source.Decompose(); } catch { }
            if (derived == null || derived.Count == 0) return;
            foreach (IGeoObject child in derived)
            {
                if (!object.ReferenceEquals(child, source))
                    AddPatchObject(child, layer, context, target, statistics, depth + 1);
            }
        }

        private static void AddEdges(IEnumerable<Edge> edges, Layer inheritedLayer, PatchContext context, Model target, Layout2DExportStatistics statistics)
        {
            // With surface edges switched off, solids, shells and faces contribute nothing.
            if (!context.Patch.Projection.ShowSurfaceEdges) return;
            foreach (Edge edge in edges)
            {
                // UsedEdges makes an edge appear once, whether it is shared by two faces or met
                // again in another object of the same context.
                if (edge?.Curve3D == null || !context.UsedEdges.Add(edge)) continue;
                object sharedAttributes = edge.Curve3D as IGeoObject;
                // The edge curve must itself be an object to supply visibility and attributes;
                // edges the patch hides are skipped.
                if (!(sharedAttributes is IGeoObject attributeSource) || !attributeSource.IsVisible || context.Patch.IsDrawingEdgeHidden(attributeSource)) continue;
                // Layer precedence is the curve's own, then the primary face's, then the secondary
                // face's, and last the inherited one.
                Layer layer = attributeSource.Layer ?? edge.PrimaryFace?.Layer ?? edge.SecondaryFace?.Layer ?? inheritedLayer;
                if (layer != null && !context.Patch.IsLayerVisible(layer)) continue;
                bool insertedFromProjectedRegion =
                    edge.PrimaryFace != null && edge.PrimaryFace.UserData.ContainsData("RalveLin.ProjectCurvesToFace.ProjectedRegion") ||
                    edge.SecondaryFace != null && edge.SecondaryFace.UserData.ContainsData("RalveLin.ProjectCurvesToFace.ProjectedRegion");
                // Edges joining two parts of the same surface are left out, unless an adjacent
                // face carries the projected-region mark.
                if (edge.ConnectsSameSurfaces() && !insertedFromProjectedRegion) continue;
                AddProjectedCurve(edge.Curve3D, attributeSource, layer, context, target, statistics);
            }
        }

        private static void AddProjectedCurve(ICurve curve, IGeoObject attributeSource, Layer effectiveLayer, PatchContext context, Model target, Layout2DExportStatistics statistics)
        {
            // Hidden drawing edges are dropped unless the patch shows hidden lines; when shown,
            // they get the patch's hidden-line pattern and colour.
            bool drawing = CosmeticThreads.IsDrawing(attributeSource);
            bool hidden = drawing && CosmeticThreads.IsHidden(attributeSource);
            if (hidden && !context.Patch.ShowDrawingHiddenLines) return;

            ICurve2D projected = ProjectCurve(curve, context);
            if (projected == null) return;
            double[] parts;
            // Clip returns parameter pairs of the parts inside the border: [0.2, 0.5, 0.7, 1.0]
            // yields the pieces 0.2–0.5 and 0.7–1.0. A throwing clip drops the curve.
            try { parts = context.ClipBorder.Clip(projected, true); }
            catch { return; }
            if (parts == null) return;

            for (int i = 0; i + 1 < parts.Length; i += 2)
            {
                double start = Math.Max(0.0, parts[i]);
                double end = Math.Min(1.0, parts[i + 1]);
                if (end - start <= CurveParameterTolerance) continue;
                try
                {
                    // A range covering nearly 0 to 1 keeps an untrimmed clone.
                    ICurve2D trimmed = start <= CurveParameterTolerance && end >= 0.9999999999
                        ? projected.Clone()
                        : projected.Trim(start, end);
                    // Pieces become objects on the XY plane, which is the paper.
                    IGeoObject go = trimmed?.MakeGeoObject(Plane.XYPlane);
                    if (go == null || !go.HasValidData()) continue;
                    if (attributeSource != null) go.CopyAttributes(attributeSource);
                    if (hidden)
                    {
                        if (go is ILinePattern linePattern) linePattern.LinePattern = context.Patch.DrawingHiddenLinePattern;
                        if (go is IColorDef colorDef) colorDef.ColorDef = new ColorDef(string.Empty, context.Patch.DrawingHiddenLineColor);
                    }
                    // A positive drawing edge width overrides the copied line width.
                    double drawingWidth = context.Patch.GetDrawingEdgeWidth(attributeSource);
                    if (drawingWidth > 0.0 && go is ILineWidth lineWidth)
                        lineWidth.LineWidth = new LineWidth(string.Empty, drawingWidth);
                    // Copied attributes win; the effective layer fills only a missing one.
                    if (go.Layer == null) go.Layer = effectiveLayer;
                    target.Add(go);
                    statistics.AddProjectedCurve();
                }
                catch { }
            }
        }

        private static ICurve2D ProjectCurve(ICurve curve, PatchContext context)
        {
            if (curve == null)
                return null;

            Projection projection = context.Patch.Projection;
            // Parallel projections project the curve onto the projection plane and then apply the
            // placement. An ellipse seen edge-on goes to ProjectCollapsedEllipse first, falling
            // back to the general projection if that returns null.
            if (!projection.IsPerspective)
            {
                // In axonometric view an ellipse may project to a line.
                if (curve is Ellipse ellipse)
                {
                    try
                    {
                        EllipseData2D data = ellipse.CalculateProjectionData(projection.ProjectionPlane);
                        if (data.isLine)
                        {
                            ICurve2D collapsedEllipse = ProjectCollapsedEllipse(ellipse, projection.ProjectionPlane.Normal, context);
                            if (collapsedEllipse != null) return collapsedEllipse;
                        }
                    }
                    catch { }
                }
                try { return curve.GetProjectedCurve(projection.ProjectionPlane)?.GetModified(context.Placement); }
                catch { return null; }
            }

            // Perspective maps are nonlinear, so the curve is sampled in 16 equal parameter steps,
            // each refined until the midpoint lies within PaperTolerance of the chord, and the
            // points are joined as a polyline. Any failure returns null and the curve is skipped.
            try
            {
                const int linearSegments = 16;
                List<GeoPoint2D> points = new List<GeoPoint2D>();
                GeoPoint2D previous = ProjectPoint(curve.PointAt(0.0), context);
                points.Add(previous);
                for (int i = 0; i < linearSegments; ++i)
                {
                    double start = i / (double)linearSegments;
                    double end = (i + 1) / (double)linearSegments;
                    // After the first step, the last list point is the previous step's end, since
                    // refinement always appends the segment's end point.
                    GeoPoint2D startPoint = i == 0 ? previous : points[points.Count - 1];
                    GeoPoint2D endPoint = ProjectPoint(curve.PointAt(end), context);
                    AddAdaptivePerspectivePoints(curve, context, start, startPoint, end, endPoint, points, 0);
                }
                return RalveLin.Curve2D.Polyline2D.MakePolyline2D(points.ToArray());
            }
            catch { return null; }
        }

        private static ICurve2D ProjectCollapsedEllipse(Ellipse ellipse, GeoVector viewNormal, PatchContext context)
        {
            // In an axonometric view an ellipse may collapse to a segment.  Sample the ordinary and
            // tangent extrema and use the farthest transformed pair.
            List<double> parameters = new List<double> { 0.0, 1.0 };
            try
            {
                // Tangent parameters for the view normal that lie within a small margin of 0..1
                // are clamped in and others ignored; a failure leaves only the fixed samples.
                double[] tangentParameters = ((ICurve)ellipse).TangentPosition(viewNormal);
                if (tangentParameters != null)
                    foreach (double value in tangentParameters)
                        if (double.IsFinite(value) && value >= -CurveParameterTolerance && value <= 1.0 + CurveParameterTolerance)
                            parameters.Add(Math.Max(0.0, Math.Min(1.0, value)));
            }
            catch { }
            // Adds 31 evenly spaced samples, so the set holds 0, 1, the tangent values and i/32
            // for i = 1..31.
            for (int i = 1; i < MaximumRecursionDepth; ++i) parameters.Add(i / (double)MaximumRecursionDepth);

            List<GeoPoint2D> points = new List<GeoPoint2D>(parameters.Count);
            foreach (double parameter in parameters)
            {
                try
                {
                    GeoPoint2D point = ProjectPoint(ellipse.PointAt(parameter), context);
                    if (double.IsFinite(point.x) && double.IsFinite(point.y)) points.Add(point);
                }
                catch { }
            }
            if (points.Count < 2) return null;

            double bestDistance = 0.0;
            GeoPoint2D first = points[0];
            GeoPoint2D second = points[0];
            // Every pair is compared and the farthest kept; with no tangent values there are 33
            // points and 528 pairs.
            for (int i = 0; i < points.Count - 1; ++i)
            {
                for (int j = i + 1; j < points.Count; ++j)
                {
                    double distance = points[i] | points[j];
                    if (distance <= bestDistance) continue;
                    bestDistance = distance;
                    first = points[i];
                    second = points[j];
                }
            }
            // A segment no longer than this counts as a point and yields null: with PaperTolerance
            // 0.002 the limit is 2e-9, unless Precision.eps is larger.
            double collapsedEpsilon = Math.Max(Precision.eps, context.PaperTolerance * 1e-6);
            return bestDistance > collapsedEpsilon ? new Line2D(first, second) : null;
        }

        private static void AddAdaptivePerspectivePoints(ICurve curve, PatchContext context, double start, GeoPoint2D p0, double end, GeoPoint2D p1, List<GeoPoint2D> result, int depth)
        {
            double middle = (start + end) * 0.5;
            GeoPoint2D middlePoint = ProjectPoint(curve.PointAt(middle), context);
            // Limit on-screen sag through the nonlinear perspective map (not the model tolerance).
            double chordError = DistanceToSegment(middlePoint, p0, p1);
            // The midpoint's distance from the chord is measured on paper. While it is above
            // PaperTolerance and depth is under 10, the range is halved, so one of the 16 steps
            // yields at most 1024 pieces. Only the end point is appended, since the start is
            // already in the list.
            if (depth < 10 && chordError > context.PaperTolerance)
            {
                AddAdaptivePerspectivePoints(curve, context, start, p0, middle, middlePoint, result, depth + 1);
                AddAdaptivePerspectivePoints(curve, context, middle, middlePoint, end, p1, result, depth + 1);
            }
            else
            {
                result.Add(p1);
            }
        }

        private static double DistanceToSegment(GeoPoint2D point, GeoPoint2D start, GeoPoint2D end)
        {
            GeoVector2D direction = end - start;
            double lengthSquared = direction * direction;
            // A degenerate segment falls back to the distance from its start.
            if (lengthSquared <= Precision.eps * Precision.eps) return point | start;
            // The foot parameter is clamped to the segment: point (1, 1) against (0, 0)–(2, 0)
            // gives 0.5, foot (1, 0), distance 1.
            double value = ((point - start) * direction) / lengthSquared;
            value = Math.Max(0.0, Math.Min(1.0, value));
            return point | (start + value * direction);
        }

        /// <summary>
        /// Unscaled projection followed by the patch's placement, the same mapping the curve paths
        /// use.
        /// </summary>
        private static GeoPoint2D ProjectPoint(GeoPoint point, PatchContext context)
            => context.Placement * context.Patch.Projection.ProjectUnscaled(point);

        private static void AddProjectedText(Text source, Layer effectiveLayer, PatchContext context, Model target, Layout2DExportStatistics statistics)
        {
            try
            {
                if (source.Clone() is not RalveLin.GeoObject.Text clone) return;
                // The location and the tips of both direction vectors are projected, and the
                // vectors are rebuilt from the differences, so size, slant and orientation follow
                // the projection.
                GeoPoint2D location2d = ProjectPoint(source.Location, context);
                GeoPoint2D line2d = ProjectPoint(source.Location + source.LineDirection, context);
                GeoPoint2D glyph2d = ProjectPoint(source.Location + source.GlyphDirection, context);
                clone.Location = new GeoPoint(location2d);
                clone.LineDirection = new GeoVector(line2d - location2d);
                clone.GlyphDirection = new GeoVector(glyph2d - location2d);
                clone.CopyAttributes(source);
                if (clone.Layer == null) clone.Layer = effectiveLayer;
                // Text not fully inside the border is replaced by the source's glyph outlines,
                // dispatched one level deep so they are clipped like curves; the projected clone
                // is then discarded.
                if (!IsFullyInside(clone, context.ClipBorder))
                {
                    // Text cannot represent arbitrary clipped glyph outlines. Preserve the visual result as
                    // outlines first, then clip those outlines.
                    GeoObjectList outlines = source.GetOutline();
                    if (outlines == null) return;
                    const int textOutlineRecursionDepth = 1;
                    foreach (IGeoObject outline in outlines)
                        AddPatchObject(outline, effectiveLayer, context, target, statistics, textOutlineRecursionDepth);
                    return;
                }
                target.Add(clone);
                statistics.AddProjectedAnnotation();
            }
            catch { }
        }

        private static void AddProjectedHatch(Hatch source, Layer effectiveLayer, PatchContext context, Model target, Layout2DExportStatistics statistics)
        {
            if (source.CompoundShape == null) return;
            if (context.Patch.Projection.IsPerspective)
            {
                // A filled region in perspective view cannot be represented by parallel hatch lines without
                // changing the drawing plane. Expand it instead and project its parts individually.
                GeoObjectList expanded = null;
                try { expanded = source.Decompose(); }
                catch { }
                if (expanded == null) return;
                // Parts are dispatched at depth 1; a decomposition that throws or returns null
                // drops the hatch.
                const int hatchDecomposeRecursionDepth = 1;
                foreach (IGeoObject child in expanded)
                    AddPatchObject(child, effectiveLayer, context, target, statistics, hatchDecomposeRecursionDepth);
                return;
            }

            try
            {
                // Other projection modes keep the projected-boundary + Boolean-intersection path.
                // Using the projection plane here makes the placement transform valid for the
                // boundary coordinate frame.
                CompoundShape projected = source.CompoundShape
                    .Project(source.Plane, context.Patch.Projection.ProjectionPlane)
                    .GetModified(context.Placement);
                // The shape is intersected with the clip border at a precision of one thousandth
                // of PaperTolerance, e.g. 2e-6 for 0.002; an empty result adds nothing.
                CompoundShape clipped = CompoundShape.Intersection(
                    projected,
                    new CompoundShape(new SimpleShape(context.ClipBorder)),
                    Math.Max(context.PaperTolerance * 1e-3, Precision.eps));
                if (clipped == null || clipped.Empty) return;

                // The new hatch lies on the paper plane with the source's style and attributes,
                // and Recalc runs only after shape and style are set.
                Hatch result = Hatch.Construct();
                result.Plane = Plane.XYPlane;
                result.CompoundShape = clipped;
                result.HatchStyle = source.HatchStyle;
                result.CopyAttributes(source);
                if (result.Layer == null) result.Layer = effectiveLayer;
                result.Recalc();
                target.Add(result);
                statistics.AddProjectedAnnotation();
            }
            catch { }
        }

        /// <summary>
        /// Only the four corners of the object's XY extent are tested, and a corner on the border
        /// counts as inside. An empty extent or a failing extent query returns false, which sends
        /// text to the outline path.
        /// </summary>
        private static bool IsFullyInside(IGeoObject source, Border border)
        {
            BoundingCube extent;
            try { extent = source.GetExtent(0.0); }
            catch { return false; }
            if (extent.IsEmpty) return false;

            GeoPoint2D[] corners = new[]
            {
                new GeoPoint2D(extent.Xmin, extent.Ymin),
                new GeoPoint2D(extent.Xmax, extent.Ymin),
                new GeoPoint2D(extent.Xmax, extent.Ymax),
                new GeoPoint2D(extent.Xmin, extent.Ymax)
            };
            foreach (GeoPoint2D corner in corners)
            {
                if (border.GetPosition(corner) == Border.Position.Outside) return false;
            }
            return true;
        }

        private static int RemoveExactCurveDuplicates(Model model, double tolerance)
        {
            // Remove only curves whose geometry coincides within the tolerance.
            Dictionary<ExtentKey, List<ICurve>> existingByExtent = new Dictionary<ExtentKey, List<ICurve>>();
            GeoObjectList duplicates = new GeoObjectList();
            // Curves are bucketed by their extent rounded to twice the tolerance (at least 1e-9)
            // and compared only within their bucket; extents that round to different keys are
            // never compared.
            double extentQuantum = Math.Max(tolerance * 2.0, 1e-9);

            // Model order decides: the first curve of a geometry is kept, and each later match is
            // collected for removal.
            foreach (IGeoObject go in model)
            {
                if (!(go is ICurve candidate)) continue;
                BoundingCube extent;
                try { extent = go.GetExtent(0.0); }
                catch { continue; }
                if (extent.IsEmpty) continue;

                ExtentKey key = new ExtentKey(extent, extentQuantum);
                if (!existingByExtent.TryGetValue(key, out List<ICurve> existing))
                {
                    existing = new List<ICurve>();
                    existingByExtent.Add(key, existing);
                }
                bool duplicate = false;
                foreach (ICurve kept in existing)
                {
                    try
                    {
                        // A comparison that throws counts as no match.
                        if (Curves.SameGeometry(kept, candidate, tolerance, out _))
                        {
                            duplicate = true;
                            break;
                        }
                    }
                    catch { }
                }
                if (duplicate) duplicates.Add(go);
                else existing.Add(candidate);
            }

            // Removal happens after the loop, since the model is being enumerated during it.
            if (duplicates.Count > 0) model.Remove(duplicates);
            return duplicates.Count;
        }

        private static int RemoveMatchingCurveOverlaps(Model model, double tolerance)
        {
            GeoObjectList curves = new GeoObjectList();
            foreach (IGeoObject go in model)
            {
                if (go is ICurve) curves.Add(go);
            }
            // Prepare only computes the change. Consumed objects are removed before their
            // replacements are added, and the reported count comes from the result.
            CurveOverlapRemovalResult result = CurveOverlapRemovalOperations.Prepare(model, curves, tolerance);
            if (!result.HasChanges) return 0;
            model.Remove(result.ConsumedObjects);
            model.Add(result.ReplacementObjects);
            return result.RemovedCurveCount;
        }

        /// <summary>
        /// Hash key built from the quantized x and y bounds; z is not part of the key.
        /// </summary>
        private readonly struct ExtentKey : IEquatable<ExtentKey>
        {
            private readonly long xmin;
            private readonly long ymin;
            private readonly long xmax;
            private readonly long ymax;

            internal ExtentKey(BoundingCube extent, double quantum)
            {
                this.xmin = Quantize(extent.Xmin, quantum);
                this.ymin = Quantize(extent.Ymin, quantum);
                this.xmax = Quantize(extent.Xmax, quantum);
                this.ymax = Quantize(extent.Ymax, quantum);
            }

            private static long Quantize(double value, double quantum)
            {
                // NaN and +∞ map to long.MaxValue and -∞ to long.MinValue. Finite values round to
                // the nearest quantum, e.g. 12.3456784 with quantum 1e-6 gives 12345678,
                // saturating at the long range.
                if (!double.IsFinite(value)) return value < 0.0 ? long.MinValue : long.MaxValue;
                double scaled = Math.Round(value / quantum);
                if (scaled <= long.MinValue) return long.MinValue;
                if (scaled >= long.MaxValue) return long.MaxValue;
                return (long)scaled;
            }

            public bool Equals(ExtentKey other)
                => this.xmin == other.xmin && this.ymin == other.ymin && this.xmax == other.xmax && this.ymax == other.ymax;

            public override bool Equals(object obj) => obj is ExtentKey other && Equals(other);

            public override int GetHashCode()
            {
                unchecked
                {
                    // Multiply-by-397 and XOR mix the four bounds; unchecked lets the products
                    // wrap.
                    int hash = this.xmin.GetHashCode();
                    hash = (hash * 397) ^ this.ymin.GetHashCode();
                    hash = (hash * 397) ^ this.xmax.GetHashCode();
                    hash = (hash * 397) ^ this.ymax.GetHashCode();
                    return hash;
                }
            }
        }

        /// <summary>
        /// Per-context state. The used-edge set is fresh for each new context, so plain patches and
        /// each section leg track edges separately.
        /// </summary>
        private sealed class PatchContext
        {
            internal LayoutPatch Patch;
            internal Border ClipBorder;
            internal ModOp2D Placement;
            internal double PaperTolerance;
            internal readonly HashSet<Edge> UsedEdges = new HashSet<Edge>();
        }
    }
}
