/*
 * Lets the user pick a planar face in a source drawing view and places a new projected view that
 * looks along that face's normal. OnSetAction reads the source scale and offset, finds where the
 * model's visible-extent centre sits on the layout, and wires four inputs: face, side, alignment
 * and location. Each input change runs UpdatePreview, which builds a rotated projection,
 * optionally snaps the location onto the projected normal line, and stores a rectangle that
 * OnRepaint draws. OnDone builds the patch from that preview state, and OnRemoveAction then
 * registers one undo step that toggles the patch.
 */
using System;
using System.Drawing;
using System.Linq;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Local placement flow for an auxiliary view on a selected planar model face.
    /// The source view provides scale and model; the result is placed without a frame.
    /// </summary>
    internal sealed class ViewAuxiliaryAction : ConstructAction
    {
        private readonly LayoutView view;
        private readonly Layout layout;
        private readonly Project project;
        private readonly LayoutPatch source;
        /// <summary>
        /// Model extent over visible layers. It sizes the new projection, and when it is empty no
        /// preview can become valid.
        /// </summary>
        private readonly BoundingCube visibleExtent;
        /// <summary>
        /// Reference point shared by both views: it projects to sourceCenter in the source view and
        /// to previewCenter in the new view.
        /// </summary>
        private readonly GeoPoint anchor;
        private GeoPoint2D sourceCenter, previewCenter;
        private GeoPoint location;
        private double scale;
        private RalveLin.GeoObject.Face selectedFace, hoverFace;
        private Projection previewProjection;
        private BoundingRect previewArea;
        /// <summary>
        /// undoRegistered stops OnRemoveAction from pushing the undo step twice.
        /// </summary>
        private bool reverse, freePlacement, previewValid, undoRegistered;
        /// <summary>
        /// Non-null once OnDone has placed the view, which makes further OnDone calls do nothing.
        /// </summary>
        private LayoutPatch createdPatch;
        private GeoObjectInput faceInput;
        private GeoPointInput locationInput;

        internal ViewAuxiliaryAction(LayoutView view, Layout layout, Project project, LayoutPatch source)
            : base() {
            // The source is checked before any field is assigned, so an invalid source leaves no
            // half-built action.
            if (!ViewBaseAction.CanProjectFrom(source) || !layout.ContainsPatch(source))
                throw new ArgumentException("Invalid source drawing view");
            this.view = view; this.layout = layout; this.project = project; this.source = source;
            visibleExtent = ViewBaseAction.GetVisibleModelExtent(source.Model, source.IsLayerVisible);
            anchor = visibleExtent.IsEmpty ? GeoPoint.Origin : visibleExtent.GetCenter();
            OnlyThisView = view; ChangeTabInControlCenter = true; UseFilter = false;
        }
        public override string GetID() { return "ViewAuxiliary"; }
        public override bool WorksOnLayoutView { get { return true; } }
        public override bool AutoRepeat() { return false; }
        public override void OnSetAction() {
            TitleId = "MenuId.ViewAuxiliary";
            // The layout position is scale * unscaled + (dx, dy). For example, with scale 0.5, dx
            // 100, dy 50 and the anchor at (20, -10), sourceCenter is (110, 45).
            source.Projection.GetPlacement(out double srcScale, out double dx, out double dy);
            scale = srcScale;
            GeoPoint2D unscaled = source.Projection.ProjectUnscaled(anchor);
            sourceCenter = new GeoPoint2D(scale * unscaled.x + dx, scale * unscaled.y + dy);
            // location starts on sourceCenter, so the first preview is rejected as zero distance
            // until the location moves.
            location = new GeoPoint(sourceCenter); BasePoint = location;
            faceInput = new GeoObjectInput("ViewAuxiliary.Face");
            faceInput.MouseOverGeoObjectsEvent += PickFace;
            // A face chosen from the selection list goes through SelectFace. Items that are not
            // faces are ignored.
            faceInput.GeoObjectSelectionChangedEvent += (sender, item) => { FeedBack.RemoveSelected(item); if (item as RalveLin.GeoObject.Face is RalveLin.GeoObject.Face f) { SelectFace(f); } };
            MultipleChoiceInput sideInput = new MultipleChoiceInput("ViewAuxiliary.Side", "ViewAuxiliary.Side.Values", 0) { Optional = true };
            // Choice index 1 means the reversed side. For alignInput below, index 1 means free
            // placement.
            sideInput.SetChoiceEvent += (value) => { reverse = value == 1; UpdatePreview(); };
            sideInput.GetChoiceEvent += () => reverse ? 1 : 0;
            MultipleChoiceInput alignInput = new MultipleChoiceInput("ViewAuxiliary.Alignment", "ViewAuxiliary.Alignment.Values", 0) { Optional = true };
            alignInput.SetChoiceEvent += (value) => { freePlacement = value == 1; UpdatePreview(); };
            alignInput.GetChoiceEvent += () => freePlacement ? 1 : 0;
            locationInput = new GeoPointInput("ViewAuxiliary.Location", location) { KeepFocusUntilFixed = true };
            locationInput.GetGeoPointEvent += () => location;
            // Z is dropped because the location is a 2D layout point.
            locationInput.SetGeoPointEvent += (value) => { location = new GeoPoint(value.x, value.y, 0); UpdatePreview(); };
            // Mouse input received while a choice input has focus drives the location, so dragging
            // keeps moving the preview.
            sideInput.ForwardMouseInputTo = locationInput; alignInput.ForwardMouseInputTo = locationInput;
            SetInput(new object[] { faceInput, sideInput, alignInput, locationInput });
            ShowAttributes = false; base.OnSetAction();
        }
        /// <summary>
        /// Every mouse move updates the hover face. On button up the first picked face is selected
        /// and all candidates are offered to the input. Returns true when any planar face lies
        /// under the cursor.
        /// </summary>
        private bool PickFace(ConstructAction.GeoObjectInput sender, RalveLin.GeoObject.IGeoObject[] ignored, bool up) {
            RalveLin.GeoObject.Face[] faces = view.PickDrawingPlanarFaces(source, sender.currentMousePoint);
            hoverFace = faces.FirstOrDefault();
            if (up && hoverFace != null) {
                sender.SetGeoObject(faces.Cast<RalveLin.GeoObject.IGeoObject>().ToArray(), hoverFace);
                FeedBack.RemoveSelected(hoverFace); SelectFace(hoverFace);
            }
            InvalidatePreview(); return faces.Length > 0;
        }
        private bool SelectFace(RalveLin.GeoObject.Face face) {
            // Null or non-planar faces are refused and keep the previous selection.
            if (!(face?.Surface is RalveLin.GeoObject.PlaneSurface)) return false;
            selectedFace = face; hoverFace = null; UpdatePreview(); return true;
        }
        /// <summary>
        /// The view looks along -normal, or along +normal when reversed. The source up vector is
        /// turned by the rotation that carries the source direction onto the new one, so the new
        /// view keeps the source orientation. The dot product is clamped so that rounding cannot
        /// make Acos return NaN.
        /// </summary>
        internal static Projection CreateFaceProjection(Projection sourceProjection, GeoVector normal, bool reverse, BoundingCube extent) {
            if (sourceProjection == null || normal.IsNullVector()) return null;
            GeoVector direction = reverse ? normal.Normalized : (-normal).Normalized;
            GeoVector depth = sourceProjection.Direction.Normalized;
            GeoVector up = sourceProjection.ProjectionPlane.DirectionY.Normalized;
            GeoVector axis = depth ^ direction;
            double cos = Math.Max(-1, Math.Min(1, depth * direction));
            if (!axis.IsNullVector())
                up = ModOp.Rotate(GeoPoint.Origin, axis, new SweepAngle(Math.Acos(cos))) * up;
            else if (cos < 0) up = -up;
            // An up vector parallel to the view direction gives no usable frame, so null signals
            // failure.
            if ((direction ^ up).IsNullVector()) return null;
            Projection projection = sourceProjection.Clone();
            projection.SetDirection(direction, up, extent, true);
            projection.DrawingPlane = projection.ProjectionPlane;
            return projection;
        }
        private void UpdatePreview() {
            previewValid = false;
            // No face, a non-planar face or an empty model clears the preview.
            if (!(selectedFace?.Surface is RalveLin.GeoObject.PlaneSurface plane) || visibleExtent.IsEmpty) { InvalidatePreview(); return; }
            previewProjection = CreateFaceProjection(source.Projection, plane.Normal, reverse, visibleExtent);
            if (previewProjection == null) { InvalidatePreview(); return; }
            GeoPoint2D center = new GeoPoint2D(location.x, location.y);
            // vDelta is the face normal as it appears in the source view, in unscaled 2D.
            GeoVector2D vDelta = source.Projection.ProjectUnscaled(anchor + plane.Normal) - source.Projection.ProjectUnscaled(anchor);
            // Aligned mode keeps only the offset component along vDelta. For example, with vDelta
            // (1, 0) an offset of (30, 12) becomes (30, 0). A normal along the viewing direction
            // gives a null vDelta, and placement is then free.
            if (!freePlacement && !vDelta.IsNullVector()) { vDelta.Norm(); center = sourceCenter + (center - sourceCenter) * vDelta * vDelta; }
            previewCenter = center;
            // A view placed on the source centre is treated as invalid.
            if ((center | sourceCenter) <= Precision.eps) { InvalidatePreview(); return; }
            GeoPoint2D projectedAnchor = previewProjection.ProjectUnscaled(anchor);
            BoundingRect extent = visibleExtent.GetExtent(previewProjection);
            previewArea = PlaceArea(extent, projectedAnchor, center);
            previewValid = !previewArea.IsEmpty(); InvalidatePreview();
        }
        private BoundingRect PlaceArea(BoundingRect extent, GeoPoint2D projectedAnchor, GeoPoint2D center) {
            // Maps the unscaled extent to layout coordinates at the source scale, with the anchor
            // landing on center, then pads 2.5 on every side. For example, scale 2, Left -10,
            // anchor x 0 and center x 100 give xmin 80 and a border edge at 77.5.
            double xmin = center.x + scale * (extent.Left - projectedAnchor.x), xmax = center.x + scale * (extent.Right - projectedAnchor.x);
            double ymin = center.y + scale * (extent.Bottom - projectedAnchor.y), ymax = center.y + scale * (extent.Top - projectedAnchor.y);
            return new BoundingRect(xmin - 2.5, ymin - 2.5, xmax + 2.5, ymax + 2.5);
        }
        public override void OnDone() {
            if (createdPatch != null) return;
            // The checks are repeated because the layout or the selection may have changed since
            // the preview was built.
            if (!layout.ContainsPatch(source) || !ViewBaseAction.CanProjectFrom(source) || !(selectedFace?.Surface is RalveLin.GeoObject.PlaneSurface)) { faceInput.SetError(StringTable.GetString("ViewAuxiliary.Error.Face")); return; }
            if (!previewValid) { locationInput.SetError(StringTable.GetString("ViewAuxiliary.Error.Location")); return; }
            Projection projection = previewProjection.Clone();
            // The extent is recomputed from the model through the final projection, so the border
            // can differ from the preview rectangle.
            BoundingRect actualExtent = ViewBaseAction.GetVisibleProjectedExtentCore(source.Model, projection, source.IsLayerVisible);
            if (actualExtent.IsEmpty()) { locationInput.SetError(StringTable.GetString("ViewBase.Error.EmptyModel")); return; }
            GeoPoint2D projectedAnchor = projection.ProjectUnscaled(anchor);
            BoundingRect area = PlaceArea(actualExtent, projectedAnchor, previewCenter);
            // The offsets put the anchor at previewCenter: dx = cx - scale * ax.
            projection.SetPlacement(scale, previewCenter.x - scale * projectedAnchor.x, previewCenter.y - scale * projectedAnchor.y);
            createdPatch = layout.AddPatchAndGet(source.Model, projection, area.ToBorder(), view);
            // The new view takes the source display settings, has no frame and locks inner
            // movement.
            createdPatch.CopyDrawingViewDisplayFrom(source); createdPatch.ShowFrame = false; createdPatch.LockInnerMovement = true;
            // Gives the view a new id, records the source as its parent and keeps the source
            // projection method.
            createdPatch.ConfigureDrawingView(LayoutDrawingViewKind.Projected, Guid.NewGuid(), source.DrawingViewId, source.ProjectionMethod);
            createdPatch.SetDrawingViewName(StringTable.GetString("ViewAuxiliary.Name"));
            project.IsModified = true; base.OnDone();
        }
        public override void OnRemoveAction() {
            if (createdPatch != null && !undoRegistered) {
                undoRegistered = true; LayoutPatch patch = createdPatch; Func<bool> toggle = null;
                // Each run removes the patch if it is present and otherwise re-adds it. It then
                // pushes itself again as a new step, so undo and redo alternate.
                toggle = () => { if (layout.ContainsPatch(patch)) layout.RemovePatch(patch); else layout.AddExistingPatch(patch, view); project.IsModified = true; view.Refresh(); view.Repaint(); project.Undo.AddUndoStep(new ReversibleChange(toggle)); return true; };
                project.Undo.AddUndoStep(new ReversibleChange(toggle)); view.Refresh(); view.Repaint();
            }
            base.OnRemoveAction();
        }
        public override void OnActivate(Action oldAction, bool settingAction) { base.OnActivate(oldAction, settingAction); view.RepaintActionEvent += OnRepaint; }
        /// <summary>
        /// Unsubscribing before the base call stops repaint callbacks. The final invalidate erases
        /// the preview.
        /// </summary>
        public override void OnInactivate(Action nextAction, bool removingAction) { view.RepaintActionEvent -= OnRepaint; base.OnInactivate(nextAction, removingAction); InvalidatePreview(); }
        private void InvalidatePreview() { IView iView = view; if (iView.Canvas != null) iView.Invalidate(PaintBuffer.DrawingAspect.Active, iView.Canvas.ClientRectangle); }
        private void OnRepaint(IView v, IPaintTo3D paint) {
            // The hover face takes priority over the selection for edge highlighting.
            RalveLin.GeoObject.Face display = hoverFace ?? selectedFace;
            if (display != null) view.PaintDrawingEdgeSelection(source, display.AllEdges.Select(e => e.Curve3D as RalveLin.GeoObject.IGeoObject), null, paint);
            if (!previewValid || paint == null) return;
            GeoPoint2D[] corners = { previewArea.GetLowerLeft(), previewArea.GetLowerRight(), previewArea.GetUpperRight(), previewArea.GetUpperLeft() };
            paint.PushState();
            try {
                paint.UseZBuffer(false); paint.SetLineWidth(null); paint.SetLinePattern(null, 0); paint.SetColor(Color.RoyalBlue, 0);
                // Modulo 4 closes the rectangle. The next line joins the two centres to show the
                // alignment.
                for (int i = 0; i < 4; ++i) paint.Line2D((view.layoutToScreen * corners[i]).PointF, (view.layoutToScreen * corners[(i + 1) % 4]).PointF);
                paint.Line2D((view.layoutToScreen * sourceCenter).PointF, (view.layoutToScreen * previewCenter).PointF);
            } finally { paint.PopState(); }
        }
    }
}
