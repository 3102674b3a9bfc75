/*
 * Places a section view built from a polyline of cutting points drawn over an existing layout
 * patch. Each time the user moves the location point, TryBuildDefinition rebuilds the whole
 * definition. It picks the cut direction, chooses between an offset section (parallel segments
 * only) and an aligned section (segments rotated onto one line), builds the viewing projection and
 * sizes the target rectangle around the click. OnRepaint draws the cutting line and that rectangle
 * as feedback. When the point is fixed, OnDone reads the preview fields left by the last rebuild,
 * adds a patch that shares the source model, and adds an annotation block and a title to the paper
 * model. Removing the action then registers one undo step that toggles all three together.
 */
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace RalveLin.Actions {
    /// <summary>
    /// Places a JIS fold-cut section view on a multi-view drawing sheet.
    /// </summary>
    internal sealed class ViewSectionPlacementAction : ConstructAction {
        /// <summary>
        /// UserData key stamped on both the annotation block and the title. AllocateIdentifier
        /// scans the paper model for it, so every placed section reserves its letter for later
        /// placements.
        /// </summary>
        private const string AnnotationIdentifierKey = "RalveLin.LayoutSection.Identifier";
        private readonly LayoutView layoutView;
        private readonly Layout layout;
        private readonly Project project;
        private readonly LayoutPatch sourcePatch;
        /// <summary>
        /// Cutting points in paper coordinates of the layout. Only x and y are used for the
        /// geometry, but the 3D points are drawn directly in the annotation.
        /// </summary>
        private readonly GeoPoint[] cuttingPoints;
        private readonly string identifier;
        /// <summary>
        /// Per-instance cache of visible extents keyed by unscaled projection matrix. It is never
        /// cleared, which is consistent because sourcePatch's model is read but not changed while
        /// the action runs.
        /// </summary>
        private readonly List<ProjectedExtentCacheEntry> projectedExtentCache;

        /// <summary>
        /// Current placement on paper with z forced to 0. It is written by the input's set event
        /// and read by its get event.
        /// </summary>
        private GeoPoint location;
        private GeoPointInput locationInput;
        private Projection previewProjection;
        private BoundingRect previewArea;
        private BoundingRect previewSectionExtent;
        private List<CutSegment> previewSegments;
        private GeoVector2D dominantDirection;
        private GeoVector viewDirection;
        private GeoVector2D previewStartArrowDirection;
        private GeoVector2D previewEndArrowDirection;
        private bool previewAlignedSection;
        /// <summary>
        /// Index, after sorting, of the segment kept un-moved in an aligned section. It is 0 for
        /// offset sections.
        /// </summary>
        private int previewAlignedReferenceIndex;
        /// <summary>
        /// True when slices are ordered and bounded along projected Y rather than X. It is decided
        /// by the longest projected segment.
        /// </summary>
        private bool previewSlicesAlongY;
        private bool previewValid;
        private LayoutPatch createdPatch;
        private Block createdAnnotation;
        private Text createdTitle;
        /// <summary>
        /// Guards RegisterUndoStep so repeated removal callbacks add at most one undo step.
        /// </summary>
        private bool undoRegistered;

        internal ViewSectionPlacementAction(LayoutView layoutView, Layout layout, Project project,
                                           LayoutPatch sourcePatch, GeoPoint[] cuttingPoints) {
            this.layoutView = layoutView ?? throw new System.ArgumentNullException(nameof(layoutView));
            this.layout = layout ?? throw new System.ArgumentNullException(nameof(layout));
            this.project = project ?? throw new System.ArgumentNullException(nameof(project));
            this.sourcePatch = sourcePatch ?? throw new System.ArgumentNullException(nameof(sourcePatch));
            this.cuttingPoints = cuttingPoints ?? throw new System.ArgumentNullException(nameof(cuttingPoints));
            // The letter is chosen once, at construction, from whatever identifiers the paper
            // model holds at that moment.
            identifier = AllocateIdentifier(layout.PaperModel);
            projectedExtentCache = new List<ProjectedExtentCacheEntry>();
            OnlyThisView = layoutView;
            ChangeTabInControlCenter = true;
        }

        public override string GetID() {
            return "ViewSection.Placement";
        }

        public override bool AutoRepeat() {
            return false;
        }

        public override bool WorksOnLayoutView {
            get { return true; }
        }

        public override void OnSetAction() {
            TitleId = "MenuId.ViewSection";
            // Without a source area, the whole sheet stands in as the reference rectangle for the
            // default location.
            BoundingRect sourceArea = sourcePatch.Area?.Extent ??
                new BoundingRect(0.0, 0.0, layout.PaperWidth, layout.PaperHeight);
            // Default location is to the right of the source area, by the larger of 25 or 65% of
            // its width, capped 10 short of the paper's right edge. Example: right 100, width 60
            // gives 100 + 39 = 139, unless the paper is narrower than 149.
            location = new GeoPoint(System.Math.Min(layout.PaperWidth - 10.0,
                                                   sourceArea.Right + System.Math.Max(25.0,
                                                                                     sourceArea.Width * 0.65)),
                                   sourceArea.GetCenter().y, 0.0);
            locationInput = new GeoPointInput("ViewSection.Location", location);
            locationInput.GetGeoPointEvent += delegate { return location; };
            // Every pointer move rebuilds the full definition, so TryBuildDefinition runs on each
            // mouse move during placement.
            locationInput.SetGeoPointEvent += delegate (GeoPoint value) {
                location = new GeoPoint(value.x, value.y, 0.0);
                UpdatePreview();
            };
            locationInput.KeepFocusUntilFixed = true;
            SetInput(locationInput);
            // Builds the first preview before the base call so that the initial location already
            // has a valid rectangle, if one is possible.
            UpdatePreview();
            base.OnSetAction();
        }

        private void UpdatePreview() {
            // The projection, area, segments and directions come back as out values.
            // TryBuildDefinition also writes several preview fields directly, so a failed build
            // leaves those reset rather than stale.
            previewValid = TryBuildDefinition(location, out previewProjection, out previewArea,
                                              out previewSegments, out dominantDirection,
                                              out viewDirection);
            InvalidatePreview();
        }

        /// <summary>
        /// Returns false on any degenerate input, such as an empty model, no distinct points,
        /// collinear or null directions, or a zero scale. The caller then keeps previewValid false,
        /// and OnDone refuses to create anything.
        /// </summary>
        private bool TryBuildDefinition(GeoPoint placement, out Projection projection,
                                        out BoundingRect area, out List<CutSegment> segments,
                                        out GeoVector2D lineDirection, out GeoVector sectionViewDirection) {
            projection = null;
            area = BoundingRect.EmptyBoundingRect;
            segments = new List<CutSegment>();
            lineDirection = GeoVector2D.NullVector;
            sectionViewDirection = GeoVector.NullVector;
            // Side-effect fields are reset first, so every early return below leaves them in their
            // empty state.
            previewSlicesAlongY = false;
            previewAlignedSection = false;
            previewAlignedReferenceIndex = 0;
            previewSectionExtent = BoundingRect.EmptyBoundingRect;
            previewStartArrowDirection = GeoVector2D.NullVector;
            previewEndArrowDirection = GeoVector2D.NullVector;
            if (sourcePatch.Model == null || sourcePatch.Model.Count == 0 || sourcePatch.Projection == null) {
                return false;
            }

            List<CutSegment> allSegments = new List<CutSegment>();
            // Consecutive point pairs become segments in paper 2D. Pairs shorter than
            // Precision.eps are dropped, so a duplicated click does not create a zero-length
            // slice.
            for (int i = 0; i + 1 < cuttingPoints.Length; i++) {
                GeoPoint2D start = new GeoPoint2D(cuttingPoints[i].x, cuttingPoints[i].y);
                GeoPoint2D end = new GeoPoint2D(cuttingPoints[i + 1].x, cuttingPoints[i + 1].y);
                GeoVector2D direction = end - start;
                double rasterLength = direction.Length;
                if (rasterLength <= Precision.eps) {
                    continue;
                }
                allSegments.Add(new CutSegment() { Start = start, End = end });
            }
            if (allSegments.Count == 0) {
                return false;
            }

            // Each segment is tried as the candidate direction. The winner has the most segments
            // parallel or antiparallel to it (|cos| ≥ 0.985, about 10 degrees), then the greatest
            // total length of those segments. A candidate always counts itself, so the first
            // segment wins when no other is parallel.
            int bestCount = 0;
            double bestLength = 0.0;
            for (int i = 0; i < allSegments.Count; i++) {
                GeoVector2D candidate = allSegments[i].End - allSegments[i].Start;
                candidate.Norm();
                int parallelCount = 0;
                double totalLength = 0.0;
                for (int j = 0; j < allSegments.Count; j++) {
                    GeoVector2D other = allSegments[j].End - allSegments[j].Start;
                    double otherLength = other.Length;
                    other.Norm();
                    if (System.Math.Abs(other * candidate) < 0.985) {
                        continue;
                    }
                    parallelCount++;
                    totalLength += otherLength;
                }
                if (parallelCount > bestCount ||
                    (parallelCount == bestCount && totalLength > bestLength)) {
                    bestCount = parallelCount;
                    bestLength = totalLength;
                    lineDirection = candidate;
                }
            }
            if (lineDirection.IsNullVector()) {
                return false;
            }

            // An aligned section is used when there are several segments but no two are parallel.
            // A two-leg L-shaped cut becomes aligned, while a three-leg step (horizontal,
            // vertical, horizontal) has bestCount 2 and becomes an offset section.
            previewAlignedSection = allSegments.Count > 1 && bestCount < 2;
            if (previewAlignedSection) {
                CutSegment referenceSegment;
                // In aligned mode the direction comes from the single reference segment, replacing
                // the parallel-count winner, and every segment is kept as a slice.
                lineDirection = SelectAlignedDirection(allSegments, out referenceSegment);
                if (referenceSegment == null) {
                    return false;
                }
                referenceSegment.IsAlignedReference = true;
                segments.AddRange(allSegments);
            } else {
                // In offset mode only segments parallel to the dominant direction survive, so the
                // connecting legs of a stepped cut produce no slice.
                foreach (CutSegment segment in allSegments) {
                    GeoVector2D direction = segment.End - segment.Start;
                    direction.Norm();
                    if (System.Math.Abs(direction * lineDirection) >= 0.985) {
                        segments.Add(segment);
                    }
                }
            }
            if (segments.Count == 0) {
                return false;
            }

            // The centroid of all cutting points decides which side of the cut line the placement
            // is on.
            GeoPoint2D centroid = new GeoPoint2D(cuttingPoints.Average(point => point.x),
                                                 cuttingPoints.Average(point => point.y));
            GeoVector2D normal = new GeoVector2D(-lineDirection.y, lineDirection.x);
            // The dot product with the left-hand normal gives the side. Zero counts as positive.
            double side = (new GeoPoint2D(placement.x, placement.y) - centroid) * normal;
            double sideSign = side < 0.0 ? -1.0 : 1.0;

            Plane sourcePlane = sourcePatch.Projection.DrawingPlane;
            GeoVector normalWorld = normal.x * sourcePlane.DirectionX +
                                    normal.y * sourcePlane.DirectionY;
            if (normalWorld.IsNullVector()) {
                return false;
            }
            normalWorld.Norm();
            // The section view direction points away from the side where the view is being placed.
            sectionViewDirection = -sideSign * normalWorld;
            sectionViewDirection.Norm();

            // The first projection still provides paper orientation. Each selected
            // cut line then becomes a plane in the final section projection.
            GeoVector lineWorld = lineDirection.x * sourcePlane.DirectionX +
                                  lineDirection.y * sourcePlane.DirectionY;
            if (lineWorld.IsNullVector()) {
                return false;
            }
            lineWorld.Norm();
            // The negated source view direction stands in as the "up" direction that the section
            // view inherits.
            GeoVector referenceUp = -sourcePatch.Projection.Direction;
            if (referenceUp.IsNullVector()) {
                return false;
            }
            referenceUp.Norm();
            GeoVector2D sideDirection = sideSign * normal;
            // Mixes the cut line and the inherited up vector according to the y-components of the
            // line and the side direction. The build fails when the result is null or parallel to
            // the view direction, since no valid view frame could be formed.
            GeoVector upOnSection = lineDirection.y * lineWorld - sideDirection.y * referenceUp;
            if (upOnSection.IsNullVector() || (upOnSection ^ sectionViewDirection).IsNullVector()) {
                return false;
            }
            upOnSection.Norm();

            projection = new Projection(Projection.StandardProjection.FromTop);
            // SetDirection fixes the view orientation. The drawing plane below is then rebuilt
            // from an orthonormal x/y pair derived from the same two vectors.
            projection.SetDirection(sectionViewDirection, upOnSection, sourcePatch.Model.Extent, true);
            GeoVector xDirection = sectionViewDirection ^ upOnSection;
            if (xDirection.IsNullVector()) {
                return false;
            }
            xDirection.Norm();
            GeoVector yDirection = xDirection ^ sectionViewDirection;
            if (yDirection.IsNullVector()) {
                return false;
            }
            yDirection.Norm();
            // Ignore the source viewer's model origin.
            projection.DrawingPlane = new Plane(GeoPoint.Origin, xDirection, yDirection);
            projection.Display = Projection.DisplayMode.HiddenLines;

            double factor, dx, dy;
            // The source patch placement maps source drawing-plane coordinates to paper as paper =
            // plane*factor + (dx, dy). It is inverted below to bring cutting points into world
            // space.
            sourcePatch.Projection.GetPlacement(out factor, out dx, out dy);
            if (System.Math.Abs(factor) <= Precision.eps) {
                return false;
            }
            // Cut endpoints become world points on the source drawing plane.
            foreach (CutSegment segment in segments) {
                segment.WorldStart = SourcePaperToWorld(segment.Start, factor, dx, dy, sourcePlane);
                segment.WorldEnd = SourcePaperToWorld(segment.End, factor, dx, dy, sourcePlane);
            }
            // The aligned layout lays the slices end to end along lineWorld, starting at the
            // reference segment's WorldStart. Example: lengths 10, 20, 30 with reference index 1
            // give offsets -10, 0, 20.
            double[] worldSliceOffsets = null;
            GeoPoint worldReferencePoint = GeoPoint.Origin;
            if (previewAlignedSection) {
                int referenceIndex = segments.FindIndex(segment => segment.IsAlignedReference);
                if (referenceIndex < 0) {
                    return false;
                }
                worldSliceOffsets = new double[segments.Count];
                worldReferencePoint = segments[referenceIndex].WorldStart;
                // Walks backward from the reference, each earlier slice offset by its own length.
                for (int j = referenceIndex - 1; j >= 0; j--) {
                    worldSliceOffsets[j] = worldSliceOffsets[j + 1] -
                        segments[j].WorldStart.Distance(segments[j].WorldEnd);
                }
                // Walks forward, each later slice offset by the length of the slice before it.
                for (int j = referenceIndex + 1; j < segments.Count; j++) {
                    worldSliceOffsets[j] = worldSliceOffsets[j - 1] +
                        segments[j - 1].WorldStart.Distance(segments[j - 1].WorldEnd);
                }
            }
            for (int i = 0; i < segments.Count; i++) {
                CutSegment segment = segments[i];
                // Each aligned slice is rotated about the origin so its cut direction matches
                // lineWorld, then translated so its start lands at its assigned offset. The
                // reference slice is only rotated by an identity-like turn and stays in place.
                if (previewAlignedSection) {
                    GeoVector cutDirection = segment.WorldEnd - segment.WorldStart;
                    double cutLength = cutDirection.Length;
                    if (cutLength <= Precision.eps) {
                        return false;
                    }
                    cutDirection.Norm();
                    ModOp align = ModOp.Rotate(GeoPoint.Origin, cutDirection, lineWorld);
                    GeoPoint slicedReference = worldReferencePoint + worldSliceOffsets[i] * lineWorld;
                    segment.Transform = ModOp.Translate(slicedReference - align * segment.WorldStart) * align;
                    // The section normal is the view direction pulled back through the slice
                    // transform, expressing the view direction in the slice's own unmoved
                    // geometry.
                    segment.SectionNormal = segment.Transform.GetInverse() * sectionViewDirection;
                    if (segment.SectionNormal.IsNullVector()) {
                        return false;
                    }
                    segment.SectionNormal.Norm();
                } else {
                    segment.Transform = ModOp.Identity;
                    segment.SectionNormal = sectionViewDirection;
                }
                // Projected coordinates are taken after each slice transform, so the centers used
                // for sorting and slice boundaries reflect the moved geometry.
                GeoPoint2D projectedStart = projection.ProjectUnscaled(segment.Transform * segment.WorldStart);
                GeoPoint2D projectedEnd = projection.ProjectUnscaled(segment.Transform * segment.WorldEnd);
                segment.ProjectedStartX = projectedStart.x;
                segment.ProjectedEndX = projectedEnd.x;
                segment.ProjectedCenterX = (projectedStart.x + projectedEnd.x) * 0.5;
                segment.ProjectedStartY = projectedStart.y;
                segment.ProjectedEndY = projectedEnd.y;
                segment.ProjectedCenterY = (projectedStart.y + projectedEnd.y) * 0.5;
            }
            // Arrow directions come from the first and last slice normals. Because sorting happens
            // afterwards, these are the segments in cutting-point order, matching the endpoints
            // where the arrows are drawn.
            previewStartArrowDirection = GetPaperArrowDirection(segments[0].SectionNormal, sourcePlane);
            previewEndArrowDirection = GetPaperArrowDirection(segments[segments.Count - 1].SectionNormal,
                                                              sourcePlane);

            // The longest segment is measured by the sum of projected |dx| and |dy|.
            CutSegment firstSegment = segments.OrderByDescending(segment =>
                System.Math.Abs(segment.ProjectedEndX - segment.ProjectedStartX) +
                System.Math.Abs(segment.ProjectedEndY - segment.ProjectedStartY)).First();
            // Order the slices along the dominant projected axis of the longest segment.
            previewSlicesAlongY = System.Math.Abs(firstSegment.ProjectedEndY -
                firstSegment.ProjectedStartY) >
                System.Math.Abs(firstSegment.ProjectedEndX - firstSegment.ProjectedStartX);
            // Reorders segments along the chosen projected axis. The reference index has to be
            // searched for again after this, because its position may have moved.
            segments.Sort((left, right) => previewSlicesAlongY
                ? left.ProjectedCenterY.CompareTo(right.ProjectedCenterY)
                : left.ProjectedCenterX.CompareTo(right.ProjectedCenterX));
            if (previewAlignedSection) {
                previewAlignedReferenceIndex = segments.FindIndex(segment => segment.IsAlignedReference);
                if (previewAlignedReferenceIndex < 0) {
                    return false;
                }
            }

            BoundingRect sectionExtent = BoundingRect.EmptyBoundingRect;
            // An aligned section sizes itself from the reference slice alone, while an offset
            // section unions the extents of all slices.
            IEnumerable<CutSegment> extentSegments = previewAlignedSection
                ? new[] { segments[previewAlignedReferenceIndex] } : segments;
            foreach (CutSegment segment in extentSegments) {
                // Each slice gets a cloned projection composed with its transform. Identical
                // compositions, such as the identity transforms of offset slices, hit the extent
                // cache.
                Projection sliceProjection = projection.Clone();
                sliceProjection.SetUnscaledProjection(projection.UnscaledProjection * segment.Transform);
                sectionExtent.MinMax(GetVisibleProjectedExtent(sliceProjection));
            }
            // A section with zero width or height is rejected because it would give a degenerate
            // patch area.
            if (sectionExtent.IsEmpty() || sectionExtent.Width <= Precision.eps ||
                sectionExtent.Height <= Precision.eps) {
                return false;
            }
            previewSectionExtent = sectionExtent;

            double supplementScale = System.Math.Abs(factor);
            GeoPoint2D clickPoint = new GeoPoint2D(placement.x, placement.y);
            // Paper size is the section extent scaled by the source patch's scale plus a 5-unit
            // margin, centred on the click. Example: an extent of 40 by 20 at factor 2 gives an 85
            // by 45 rectangle.
            double widthMm = sectionExtent.Width * supplementScale + 5.0;
            double heightMm = sectionExtent.Height * supplementScale + 5.0;
            area = new BoundingRect(clickPoint.x - widthMm * 0.5, clickPoint.y - heightMm * 0.5,
                                    clickPoint.x + widthMm * 0.5, clickPoint.y + heightMm * 0.5);

            // Keep the user's click as the center of the actual section artwork.
            GeoPoint2D sectionCenter = sectionExtent.GetCenter();
            // The placement offset maps the extent centre to the click: click = scale*center +
            // offset.
            double newX = clickPoint.x - supplementScale * sectionCenter.x;
            double newY = clickPoint.y - supplementScale * sectionCenter.y;
            projection.SetPlacement(supplementScale, newX, newY);
            return true;
        }

        /// <summary>
        /// Select the most axis-aligned segment, the longest one on ties, as the
        /// reference slice and return that segment's own direction.
        /// </summary>
        private static GeoVector2D SelectAlignedDirection(List<CutSegment> segments,
                                                          out CutSegment selectedSegment) {
            // The balance value is the larger absolute component of the unit direction, which is 1
            // for a horizontal or vertical segment and about 0.707 at 45 degrees. A 1e-9 tolerance
            // treats near-equal balances as a tie, and the tie goes to the longer segment. With no
            // usable segment, the result is null and the selected segment stays null.
            GeoVector2D best = GeoVector2D.NullVector;
            selectedSegment = null;
            double bestBalance = double.NegativeInfinity;
            double bestLength = double.NegativeInfinity;
            foreach (CutSegment segment in segments) {
                GeoVector2D direction = segment.End - segment.Start;
                double length = direction.Length;
                if (length <= Precision.eps) {
                    continue;
                }
                direction.Norm();
                double balance = System.Math.Max(System.Math.Abs(direction.x),
                                                 System.Math.Abs(direction.y));
                if (balance > bestBalance + 1.0e-9 ||
                    (System.Math.Abs(balance - bestBalance) <= 1.0e-9 &&
                     length > bestLength)) {
                    best = direction;
                    selectedSegment = segment;
                    bestBalance = balance;
                    bestLength = length;
                }
            }
            return best;
        }

        private static GeoVector2D GetPaperArrowDirection(GeoVector sectionNormal,
                                                          Plane sourcePlane) {
            // Projects a world normal onto the source drawing plane's axes to get a paper
            // direction. If the normal is perpendicular to the plane, the result stays null and is
            // left unnormalised for the caller to replace.
            GeoVector2D result = new GeoVector2D(
                sectionNormal * sourcePlane.DirectionX,
                sectionNormal * sourcePlane.DirectionY);
            if (!result.IsNullVector()) {
                result.Norm();
            }
            return result;
        }

        /// <summary>
        /// Measure projected bounds of the visible objects for a specific candidate
        /// view, skipping hidden layers and draft lines. Results are cached per
        /// unscaled projection.
        /// </summary>
        private BoundingRect GetVisibleProjectedExtent(Projection projection) {
            // Without a projection or a model, an empty rectangle is returned and nothing is
            // cached.
            if (projection == null || sourcePatch.Model == null) {
                return BoundingRect.EmptyBoundingRect;
            }
            ModOp unscaledProjection = projection.UnscaledProjection;
            // Linear scan comparing the full matrix within 1e-9 per entry, so numerically equal
            // projections reuse one measurement.
            for (int cached = 0; cached < projectedExtentCache.Count; cached++) {
                ProjectedExtentCacheEntry entry = projectedExtentCache[cached];
                if (SameProjection(entry.UnscaledProjection, unscaledProjection)) {
                    return entry.Extent;
                }
            }

            BoundingRect result = BoundingRect.EmptyBoundingRect;
            Model model = sourcePatch.Model;
            for (int i = 0; i < model.Count; i++) {
                IGeoObject obj = model[i];
                if (obj == null || !obj.IsVisible) {
                    continue;
                }
                // Objects on layers hidden in the source patch are excluded, while objects without
                // a layer are always included.
                if (obj.Layer != null && !sourcePatch.IsLayerVisible(obj.Layer)) {
                    continue;
                }
                // Draft-line geometry is not section mass.
                if (obj.Layer != null && string.Equals(obj.Layer.Name, "下書き線",
                                                       System.StringComparison.Ordinal)) {
                    continue;
                }
                result.MinMax(obj.GetExtent(projection, ExtentPrecision.Raw));
            }
            // If every object was filtered out, the projected model extent is used instead, so the
            // result is empty only for an empty model extent.
            if (result.IsEmpty()) {
                result = model.Extent.GetExtent(projection);
            }
            projectedExtentCache.Add(new ProjectedExtentCacheEntry() {
                UnscaledProjection = unscaledProjection,
                Extent = result
            });
            return result;
        }

        /// <summary>
        /// Compares only the first three rows, which hold the 3x4 affine part of the matrix.
        /// </summary>
        private static bool SameProjection(ModOp first, ModOp second) {
            for (int row = 0; row < 3; row++) {
                for (int column = 0; column < 4; column++) {
                    if (System.Math.Abs(first[row, column] - second[row, column]) > 1.0e-9) {
                        return false;
                    }
                }
            }
            return true;
        }

        private static GeoPoint SourcePaperToWorld(GeoPoint2D paper, double factor,
                                                   double dx, double dy, Plane sourcePlane) {
            // Inverse of the source placement: (paper - offset) / factor gives plane coordinates,
            // which are then lifted to world points on the source drawing plane.
            // TryBuildDefinition has already rejected a factor near zero.
            return sourcePlane.ToGlobal(new GeoPoint2D((paper.x - dx) / factor,
                                                      (paper.y - dy) / factor));
        }

        public override void OnDone() {
            // On an invalid preview, the action shows an error and resets the input for another
            // try instead of ending.
            if (!previewValid || previewProjection == null || previewSegments == null || previewSegments.Count == 0) {
                locationInput?.SetError(StringTable.GetString("ViewSection.Error.OffsetLine"));
                ResetInputObjectsForRepeat(locationInput);
                return;
            }

            // This id links the patch, the annotation block and the title through their UserData
            // and the patch's view configuration.
            System.Guid viewId = System.Guid.NewGuid();
            // The new patch shares the source model and shows it through the section projection
            // inside the preview rectangle.
            createdPatch = layout.AddPatchAndGet(sourcePatch.Model, previewProjection,
                                                 previewArea.ToBorder(), layoutView);
            createdPatch.ShowFrame = false;
            createdPatch.LockInnerMovement = true;
            createdPatch.ShowDrawingHiddenLines = false;
            createdPatch.ConfigureDrawingView(LayoutDrawingViewKind.Section, viewId,
                                              sourcePatch.DrawingViewId, sourcePatch.ProjectionMethod);
            // Human-readable name in the patch list; the letter identifier itself
            // stays in UserData and the annotation.
            createdPatch.SetDrawingViewName(identifier + "-" + identifier + " " +
                                            StringTable.GetString("ViewSection.ViewName"));
            // The stored extent is normally non-empty after a valid build. The fallback measures
            // the whole section projection.
            BoundingRect sectionExtent = previewSectionExtent;
            if (sectionExtent.IsEmpty()) {
                sectionExtent = GetVisibleProjectedExtent(previewProjection);
            }

            // The arrays are parallel and indexed in the sorted slice order computed during the
            // preview.
            GeoPoint[] worldCenters = new GeoPoint[previewSegments.Count];
            GeoVector[] sectionNormals = new GeoVector[previewSegments.Count];
            ModOp[] sliceTransforms = new ModOp[previewSegments.Count];
            double[] sliceBoundariesA = new double[previewSegments.Count];
            double[] sliceBoundariesB = new double[previewSegments.Count];
            for (int i = 0; i < previewSegments.Count; i++) {
                CutSegment segment = previewSegments[i];
                worldCenters[i] = new GeoPoint((segment.WorldStart.x + segment.WorldEnd.x) * 0.5,
                                               (segment.WorldStart.y + segment.WorldEnd.y) * 0.5,
                                               (segment.WorldStart.z + segment.WorldEnd.z) * 0.5);
                sectionNormals[i] = segment.SectionNormal;
                sliceTransforms[i] = segment.Transform;
                double segmentMinimum = previewSlicesAlongY
                    ? System.Math.Min(segment.ProjectedStartY, segment.ProjectedEndY)
                    : System.Math.Min(segment.ProjectedStartX, segment.ProjectedEndX);
                double segmentMaximum = previewSlicesAlongY
                    ? System.Math.Max(segment.ProjectedStartY, segment.ProjectedEndY)
                    : System.Math.Max(segment.ProjectedStartX, segment.ProjectedEndX);
                // Slice boundaries meet halfway between neighbours along the slice axis, and the
                // outer boundaries extend to the section extent. Example: X ranges [0,10] and
                // [14,30] give B0 = A1 = 12, so adjacent slices share one edge with no gap.
                sliceBoundariesA[i] = i == 0
                    ? (previewSlicesAlongY ? sectionExtent.Bottom : sectionExtent.Left)
                    : ((previewSlicesAlongY
                        ? System.Math.Max(previewSegments[i - 1].ProjectedStartY,
                                          previewSegments[i - 1].ProjectedEndY)
                        : System.Math.Max(previewSegments[i - 1].ProjectedStartX,
                                          previewSegments[i - 1].ProjectedEndX)) +
                       segmentMinimum) * 0.5;
                sliceBoundariesB[i] = i == previewSegments.Count - 1
                    ? (previewSlicesAlongY ? sectionExtent.Top : sectionExtent.Right)
                    : (segmentMaximum +
                       (previewSlicesAlongY
                        ? System.Math.Min(previewSegments[i + 1].ProjectedStartY,
                                          previewSegments[i + 1].ProjectedEndY)
                        : System.Math.Min(previewSegments[i + 1].ProjectedStartX,
                                          previewSegments[i + 1].ProjectedEndX))) * 0.5;
            }
            createdPatch.ConfigureSectionView(identifier, worldCenters, sectionNormals,
                                              sliceBoundariesA, sliceBoundariesB, 2.5);
            // Hatching runs 45 degrees from the dominant cut direction.
            createdPatch.ConfigureSectionHatchAngle(
                new Angle(new Angle(dominantDirection).Radian + System.Math.PI * 0.25));
            createdPatch.ConfigureSectionSliceAxis(previewSlicesAlongY);
            createdPatch.ConfigureSectionSliceTransforms(sliceTransforms);
            createdPatch.ConfigureAlignedSection(previewAlignedSection, previewAlignedReferenceIndex);

            createdAnnotation = BuildJisAnnotation(viewId, previewArea);
            createdTitle = BuildSectionTitle(viewId);
            // the paper's changes are the project's undo steps; the toggle registered when the action ends undoes these
            project.Undo.UpdateDerivedData(() => { layout.PaperModel.Add(createdAnnotation); layout.PaperModel.Add(createdTitle); });
            project.IsModified = true;
            layoutView.Refresh();
            if (layoutView.Canvas != null) {
                layoutView.Repaint();
            }
            // Removing the action triggers OnRemoveAction, which registers the undo step now that
            // all three created objects exist.
            RemoveThisAction();
        }

        private Block BuildJisAnnotation(System.Guid viewId, BoundingRect sectionArea) {
            Block block = Block.Construct();
            // Block and title reuse one letter twice, so identifier "B" gives "B-B".
            block.Name = identifier + "-" + identifier + " section annotation";
            block.UserData["RalveLin.LayoutSection.Annotation"] = true;
            block.UserData["RalveLin.LayoutSection.ViewId"] = viewId.ToString("D");
            block.UserData[AnnotationIdentifierKey] = identifier;

            ColorDef annotationColor = new ColorDef("JIS section annotation", System.Drawing.Color.Black);
            LineWidth thinLine = new LineWidth("JIS thin", 0.25);
            LineWidth thickLine = new LineWidth("JIS thick", 0.5);
            // The dash array lists lengths for the thin chain line drawn along each cutting leg.
            LinePattern chainLine = new LinePattern("JIS thin chain", new double[] { 8.0, 2.0, 1.0, 2.0 });

            // Reached only after a valid preview, which needs at least two distinct cutting
            // points, so indices 1 and Length-2 below exist.
            for (int i = 0; i + 1 < cuttingPoints.Length; i++) {
                RalveLin.GeoObject.Line primary = RalveLin.GeoObject.Line.TwoPoints(
                    cuttingPoints[i], cuttingPoints[i + 1]);
                primary.ColorDef = annotationColor;
                primary.LineWidth = thinLine;
                primary.LinePattern = chainLine;
                block.Add(primary);
            }

            // Outer ends get 5-unit thick marks and interior corners 2.5-unit marks, each measured
            // along the adjoining leg.
            double endExtension = 5.0;
            double middleExtension = endExtension * 0.5;
            AddThickEnd(block, cuttingPoints[0], cuttingPoints[1], thickLine, annotationColor,
                        endExtension);
            AddThickEnd(block, cuttingPoints[cuttingPoints.Length - 1],
                        cuttingPoints[cuttingPoints.Length - 2], thickLine, annotationColor,
                        endExtension);
            // Every interior corner gets a thick mark on both adjoining legs.
            for (int i = 1; i + 1 < cuttingPoints.Length; i++) {
                GeoPoint createdCorner = cuttingPoints[i];
                AddThickEnd(block, createdCorner, cuttingPoints[i - 1], thickLine, annotationColor,
                            middleExtension);
                AddThickEnd(block, createdCorner, cuttingPoints[i + 1], thickLine, annotationColor,
                            middleExtension);
            }

            GeoVector2D startDirection = previewStartArrowDirection;
            GeoVector2D endDirection = previewEndArrowDirection;
            // If a slice normal has no component on the source plane, the arrow falls back to the
            // dominant direction's left normal. A missing end arrow copies the start arrow.
            if (startDirection.IsNullVector()) {
                startDirection = new GeoVector2D(-dominantDirection.y, dominantDirection.x);
            }
            if (endDirection.IsNullVector()) {
                endDirection = startDirection;
            }
            startDirection.Norm();
            endDirection.Norm();
            AddArrowAndIdentifier(block, cuttingPoints[0], startDirection, annotationColor, thickLine);
            AddArrowAndIdentifier(block, cuttingPoints[cuttingPoints.Length - 1], endDirection,
                                  annotationColor, thickLine);
            // The reference point is set to the centre of the placed section rectangle, not of the
            // cutting line.
            block.RefPoint = new GeoPoint(sectionArea.GetCenter().x, sectionArea.GetCenter().y, 0.0);
            return block;
        }

        private Text BuildSectionTitle(System.Guid viewId) {
            ColorDef annotationColor = new ColorDef("JIS section annotation", System.Drawing.Color.Black);
            BoundingRect worldExtent = previewSectionExtent;
            if (worldExtent.IsEmpty()) {
                worldExtent = GetVisibleProjectedExtent(previewProjection);
            }
            double factor, dx, dy;
            previewProjection.GetPlacement(out factor, out dx, out dy);
            // Maps the model-space extent to paper with the final placement. Swapping keeps left <
            // right and bottom < top when the factor is negative.
            double left = worldExtent.Left * factor + dx;
            double right = worldExtent.Right * factor + dx;
            double bottom = worldExtent.Bottom * factor + dy;
            double top = worldExtent.Top * factor + dy;
            if (left > right) {
                double swap = right; right = left; left = swap;
            }
            if (bottom > top) {
                double swap = top; top = bottom; bottom = swap;
            }
            // The title sits 5 above the section, or 5 below it when that would come within 2 of
            // the paper's top edge.
            double titleY = top + 5.0;
            if (titleY > layout.PaperHeight - 2.0) {
                titleY = bottom - 5.0;
            }
            Text title = MakePaperText(identifier + "-" + identifier,
                                       new GeoPoint((left + right) * 0.5, titleY, 0.0),
                                       3.5, annotationColor);
            title.UserData["RalveLin.LayoutSection.Title"] = true;
            title.UserData["RalveLin.LayoutSection.ViewId"] = viewId.ToString("D");
            title.UserData[AnnotationIdentifierKey] = identifier;
            return title;
        }

        private static void AddThickEnd(Block block, GeoPoint at, GeoPoint toward,
                                        LineWidth width, ColorDef color,
                                        double length = 5.0) {
            // A marker is skipped when the two points coincide, since no direction exists.
            GeoVector horizontal = toward - at;
            if (horizontal.IsNullVector()) {
                return;
            }
            horizontal.Norm();
            RalveLin.GeoObject.Line mark = RalveLin.GeoObject.Line.TwoPoints(at, at + length * horizontal);
            mark.ColorDef = color;
            mark.LineWidth = width;
            mark.LinePattern = null;
            block.Add(mark);
        }

        /// <summary>
        /// Build a small inward isosceles arrowhead and an identifier away from the
        /// section edge. The apex contacts the terminal point of the retained section.
        /// </summary>
        private void AddArrowAndIdentifier(Block block, GeoPoint endpoint, GeoVector2D direction,
                                           ColorDef color, LineWidth width) {
            // The arrow points along direction with its apex at the endpoint. The stem reaches 6
            // units back, the two barbs go 2.2 back and 1.1 to each side, and the letter sits 2.5
            // beyond the stem's far end.
            GeoVector along = new GeoVector(direction.x, direction.y, 0.0);
            GeoVector across = new GeoVector(-direction.y, direction.x, 0.0);
            GeoPoint stem = endpoint - 6.0 * along;
            RalveLin.GeoObject.Line stemLine = RalveLin.GeoObject.Line.TwoPoints(stem, endpoint);
            stemLine.ColorDef = color;
            stemLine.LineWidth = width;
            block.Add(stemLine);
            RalveLin.GeoObject.Line first = RalveLin.GeoObject.Line.TwoPoints(
                endpoint, endpoint - 2.2 * along + 1.1 * across);
            RalveLin.GeoObject.Line second = RalveLin.GeoObject.Line.TwoPoints(
                endpoint, endpoint - 2.2 * along - 1.1 * across);
            first.ColorDef = second.ColorDef = color;
            first.LineWidth = second.LineWidth = width;
            block.Add(first);
            block.Add(second);
            block.Add(MakePaperText(identifier, stem - 2.5 * along, 3.5, color));
        }

        private static Text MakePaperText(string value, GeoPoint location, double size,
                                          ColorDef color) {
            Text text = Text.Construct();
            text.Location = location;
            // Text size is set through direction vector lengths, so size 3.5 gives 3.5-unit axis
            // vectors.
            text.SetDirections(size * GeoVector.XAxis, size * GeoVector.YAxis);
            text.Font = "Arial";
            text.TextString = value;
            text.Alignment = Text.AlignMode.Center;
            text.LineAlignment = Text.LineAlignMode.Center;
            text.ColorDef = color;
            return text;
        }

        /// <summary>
        /// Collect identifiers already present in this sheet's model and continue the
        /// familiar A, B, ..., Z, AA, AB... sequence.
        /// </summary>
        private static string AllocateIdentifier(Model paperModel) {
            // Comparison ignores case and trimmed whitespace, so "b" stored by another section
            // also blocks "B".
            HashSet<string> used = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
            if (paperModel != null) {
                for (int i = 0; i < paperModel.Count; i++) {
                    object stored = paperModel[i]?.UserData?[AnnotationIdentifierKey];
                    if (stored is string value && !string.IsNullOrWhiteSpace(value)) {
                        used.Add(value.Trim());
                    }
                }
            }
            // 26 single letters plus 676 two-letter pairs cover A through ZZ. If all are taken,
            // the fallback adds digits from the current tick count.
            for (int index = 0; index < 26 + 26 * 26; index++) {
                string candidate = ToLetters(index);
                if (!used.Contains(candidate)) {
                    return candidate;
                }
            }
            return "A" + System.DateTime.UtcNow.Ticks.ToString().Substring(12);
        }

        /// <summary>
        /// Bijective base-26 conversion. Index 0 gives "A", 25 gives "Z", 26 gives "AA", 27 gives
        /// "AB" and 701 gives "ZZ". Subtracting 1 before each digit is what makes 26 become "AA"
        /// instead of "BA".
        /// </summary>
        private static string ToLetters(int index) {
            string result = string.Empty;
            for (int value = index + 1; value > 0; value /= 26) {
                value -= 1;
                result = ((char)('A' + (value % 26))) + result;
            }
            return result;
        }

        public override void OnActivate(Action oldActiveAction, bool settingAction) {
            base.OnActivate(oldActiveAction, settingAction);
            // The repaint handler is attached only while the action is active, so the magenta
            // preview disappears after the action is deactivated or removed.
            layoutView.RepaintActionEvent += OnRepaint;
            InvalidatePreview();
        }

        public override void OnInactivate(Action newActiveAction, bool removingAction) {
            layoutView.RepaintActionEvent -= OnRepaint;
            base.OnInactivate(newActiveAction, removingAction);
            InvalidatePreview();
        }

        public override void OnRemoveAction() {
            RegisterUndoStep();
            base.OnRemoveAction();
        }

        private void RegisterUndoStep() {
            // Nothing is registered when placement was never completed, for example when the
            // action is cancelled before OnDone.
            if (undoRegistered || createdPatch == null || createdAnnotation == null || createdTitle == null) {
                return;
            }
            undoRegistered = true;
            System.Func<bool> toggle = null;
            // The toggle adds or removes all three objects depending on whether the patch is
            // present. It then pushes a new ReversibleChange wrapping itself, so each run
            // registers the next opposite toggle.
            toggle = delegate {
                bool wasAdded = layout.ContainsPatch(createdPatch);
                if (wasAdded) {
                    layout.RemovePatch(createdPatch);
                    layout.PaperModel.Remove(createdAnnotation);
                    layout.PaperModel.Remove(createdTitle);
                } else {
                    layout.AddExistingPatch(createdPatch, layoutView);
                    layout.PaperModel.Add(createdAnnotation);
                    layout.PaperModel.Add(createdTitle);
                }
                project.IsModified = true;
                layoutView.Refresh();
                if (layoutView.Canvas != null) {
                    layoutView.Repaint();
                }
                project.Undo.AddUndoStep(new ReversibleChange(toggle));
                return true;
            };
            project.Undo.AddUndoStep(new ReversibleChange(toggle));
        }

        private void OnRepaint(IView view, IPaintTo3D paintTo3D) {
            // Other views sharing the repaint event are ignored.
            if (!ReferenceEquals(view, layoutView) || paintTo3D == null) {
                return;
            }
            paintTo3D.PushState();
            try {
                paintTo3D.UseZBuffer(false);
                paintTo3D.SetColor(Color.Magenta, 0);
                paintTo3D.SetLinePattern(null, 0);
                // Draws the raw cutting polyline, including legs dropped from an offset section,
                // transformed from layout to screen coordinates.
                for (int i = 0; i + 1 < cuttingPoints.Length; i++) {
                    GeoPoint2D a = layoutView.layoutToScreen *
                        new GeoPoint2D(cuttingPoints[i].x, cuttingPoints[i].y);
                    GeoPoint2D b = layoutView.layoutToScreen *
                        new GeoPoint2D(cuttingPoints[i + 1].x, cuttingPoints[i + 1].y);
                    paintTo3D.Line2D(a.PointF, b.PointF);
                }
                // The blue frame appears only while the current location gives a valid definition.
                if (previewValid) {
                    GeoPoint2D p0 = layoutView.layoutToScreen * previewArea.GetLowerLeft();
                    GeoPoint2D p1 = layoutView.layoutToScreen * previewArea.GetLowerRight();
                    GeoPoint2D p2 = layoutView.layoutToScreen * previewArea.GetUpperRight();
                    GeoPoint2D p3 = layoutView.layoutToScreen * previewArea.GetUpperLeft();
                    paintTo3D.SetColor(Color.RoyalBlue, 0);
                    paintTo3D.Line2D(p0.PointF, p1.PointF);
                    paintTo3D.Line2D(p1.PointF, p2.PointF);
                    paintTo3D.Line2D(p2.PointF, p3.PointF);
                    paintTo3D.Line2D(p3.PointF, p0.PointF);
                }
            } finally {
                paintTo3D.SetLinePattern(null, 0);
                paintTo3D.PopState();
            }
        }

        private void InvalidatePreview() {
            IView view = layoutView;
            // The repaint is skipped when the view has no canvas yet.
            if (view?.Canvas != null) {
                view.Invalidate(PaintBuffer.DrawingAspect.Active, view.Canvas.ClientRectangle);
            }
        }

        /// <summary>
        /// Working data for one cut leg. It holds the paper endpoints, their world points, the
        /// transform that moves the slice into the section, the pulled-back view normal, and
        /// projected coordinates used for sorting and slice boundaries.
        /// </summary>
        private sealed class CutSegment {
            internal GeoPoint2D Start;
            internal GeoPoint2D End;
            internal GeoPoint WorldStart;
            internal GeoPoint WorldEnd;
            internal double ProjectedCenterX;
            internal double ProjectedStartX;
            internal double ProjectedEndX;
            internal double ProjectedCenterY;
            internal double ProjectedStartY;
            internal double ProjectedEndY;
            internal GeoVector SectionNormal;
            internal bool IsAlignedReference;
            /// <summary>
            /// Identity by default. Offset sections keep it, while aligned sections replace it with
            /// a rotate-then-translate.
            /// </summary>
            internal ModOp Transform = ModOp.Identity;
        }

        /// <summary>
        /// Pairs an unscaled projection matrix with the visible extent measured under it.
        /// </summary>
        private sealed class ProjectedExtentCacheEntry {
            internal ModOp UnscaledProjection;
            internal BoundingRect Extent;
        }
    }
}
