/*
 * Makes a clipped copy of drawing objects inside a rectangle or circle drawn on the work plane,
 * then lets the user place that copy. ClipCopy2DAction uses three clicks: the first corner or
 * circle center, then the opposite corner or a rim point, then the destination. After the second
 * click it builds the border and gathers candidates, which are either the preselected objects or
 * the visible objects in the border's projected extent. It passes these to
 * ClipCopy2DSupport.CreateClippedCopies, which sends hatches to region intersection, curves to
 * parameter trimming and blocks to recursive decomposition, and keeps any other object whole only
 * if it lies inside. The clipped pieces and a copy of the boundary form a preview block that
 * follows the mouse until the destination click ends the action.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin.UserInterface;
using RalveLin.Substitutes;

namespace RalveLin.Actions
{
    /// <summary>
    /// Projected 2D work-plane copy clipped by a rectangle or circle. Hatches are
    /// clipped as regions, while other visible work-plane objects are split or
    /// selected according to the selected boundary's exact intersection result.
    /// </summary>
    public static class ClipCopy2DSupport
    {
        /// <summary>
        /// Minimum width of a kept parameter range on the curve's 0..1 parameter scale; ranges of
        /// this width or less are skipped as degenerate pieces.
        /// </summary>
        private const double ParameterTolerance = 1e-10;

        /// <summary>
        /// Returns an empty list if sourceObjects, projection or clippingBorder is null.
        /// clippingBorder is in drawing-plane 2D coordinates and is used to cut curves and hatches,
        /// while projectedBorder is the same outline in projection-plane coordinates and is used
        /// only for the extent-based containment tests.
        /// </summary>
        public static GeoObjectList CreateClippedCopies(
            IEnumerable<IGeoObject> sourceObjects,
            Plane drawingPlane,
            Projection projection,
            Border clippingBorder)
        {
            GeoObjectList result = new GeoObjectList();
            if (sourceObjects == null || projection == null || clippingBorder == null)
            {
                return result;
            }

            Border projectedBorder;
            try
            {
                projectedBorder = clippingBorder.Project(drawingPlane, projection.ProjectionPlane);
            }
            catch
            {
                // If projecting the border fails, the drawing-plane border is used unchanged for
                // the containment tests.
                projectedBorder = clippingBorder;
            }

            foreach (IGeoObject sourceObject in sourceObjects)
            {
                ClipObject(sourceObject, drawingPlane, projection, clippingBorder, projectedBorder, result, 0);
            }

            return result;
        }

        /// <summary>
        /// Sends each object to the clipping that suits its type, checking Hatch first and ICurve
        /// second. The depth limit of 32 stops decomposition of deeply nested blocks; deeper
        /// objects are silently left out of the result.
        /// </summary>
        private static void ClipObject(
            IGeoObject source,
            Plane drawingPlane,
            Projection projection,
            Border clippingBorder,
            Border projectedBorder,
            GeoObjectList result,
            int recursionDepth)
        {
            if (source == null || recursionDepth > 32)
            {
                return;
            }

            if (source is Hatch hatch)
            {
                ClipHatch(hatch, drawingPlane, clippingBorder, result);
                return;
            }

            if (source is ICurve curve)
            {
                ClipCurve(curve, source, drawingPlane, clippingBorder, result);
                return;
            }

            // A block whose Decompose throws or returns null is not dropped here; it falls through
            // to the whole-object containment test below.
            if (source is Block || source is BlockRef)
            {
                GeoObjectList childObjects;
                try
                {
                    childObjects = source.Decompose();
                }
                catch
                {
                    childObjects = null;
                }

                if (childObjects != null)
                {
                    foreach (IGeoObject child in childObjects)
                    {
                        ClipObject(child, drawingPlane, projection, clippingBorder, projectedBorder, result, recursionDepth + 1);
                    }
                    return;
                }
            }

            // Objects that are not hatches, curves or decomposable blocks cannot be cut, so they
            // are copied whole when contained and dropped when they are only partly inside.
            if (IsFullyContained(source, projection, projectedBorder))
            {
                IGeoObject clonedObject = source.Clone();
                clonedObject?.CopyAttributes(source);
                if (clonedObject != null)
                {
                    result.Add(clonedObject);
                }
            }
        }

        /// <summary>
        /// Flattens the curve into the drawing plane, asks the border for the parameter ranges that
        /// lie inside, and trims the flat curve to each range. Each piece is rebuilt as a geo
        /// object in the drawing plane, so a curve that leaves the plane is copied as its
        /// projection.
        /// </summary>
        private static void ClipCurve(
            ICurve curve,
            IGeoObject source,
            Plane drawingPlane,
            Border clippingBorder,
            GeoObjectList result)
        {
            ICurve2D projectedCurve;
            try
            {
                projectedCurve = curve.GetProjectedCurve(drawingPlane);
            }
            catch
            {
                projectedCurve = null;
            }

            if (projectedCurve == null)
            {
                return;
            }

            double[] parameters;
            try
            {
                // Border.Clip returns interleaved parameter ranges for the parts
                // inside the rectangle or circle.
                parameters = clippingBorder.Clip(projectedCurve, true);
            }
            catch
            {
                parameters = null;
            }

            if (parameters == null)
            {
                return;
            }

            // Parameters come in start/end pairs, and an unpaired trailing value is ignored by the
            // i + 1 bound. For example, {-0.01, 0.3, 0.6, 0.6} gives [0, 0.3] after clamping,
            // while the second pair has zero width and is skipped.
            for (int i = 0; i + 1 < parameters.Length; i += 2)
            {
                double start = Math.Max(0.0, parameters[i]);
                double end = Math.Min(1.0, parameters[i + 1]);
                if (end - start <= ParameterTolerance)
                {
                    continue;
                }

                // A failed trim or conversion drops only that piece; the other ranges of the same
                // curve are still added.
                try
                {
                    ICurve2D clippedProjectedCurve = projectedCurve.Trim(start, end);
                    IGeoObject geoObject = clippedProjectedCurve?.MakeGeoObject(drawingPlane);
                    if (geoObject == null)
                    {
                        continue;
                    }

                    geoObject.CopyAttributes(source);
                    result.Add(geoObject);
                }
                catch
                {
                    // ignore pieces that cannot be represented by the current geometry
                }
            }
        }

        /// <summary>
        /// Moves the hatch's compound shape from the hatch's own plane into the drawing plane and
        /// intersects it with the border as a region. It then builds a new hatch in the drawing
        /// plane that keeps the source style and attributes. Any exception drops the whole hatch.
        /// </summary>
        private static void ClipHatch(
            Hatch source,
            Plane drawingPlane,
            Border clippingBorder,
            GeoObjectList result)
        {
            if (source.CompoundShape == null)
            {
                return;
            }

            try
            {
                CompoundShape projectedShape = source.CompoundShape.Project(source.Plane, drawingPlane);
                CompoundShape border = new CompoundShape(new SimpleShape(clippingBorder));
                // The intersection tolerance grows with the border size but is never below
                // Precision.eps. A 200 by 50 rectangle gives 200 * 1e-9 = 2e-7.
                double scaleExtent = Math.Max(clippingBorder.Extent.Width, clippingBorder.Extent.Height);
                double area = Math.Max(Precision.eps, scaleExtent * 1e-9);
                CompoundShape clippedShape = CompoundShape.Intersection(projectedShape, border, area);
                if (clippedShape == null || clippedShape.Empty)
                {
                    return;
                }

                Hatch clippedHatch = Hatch.Construct();
                clippedHatch.Plane = drawingPlane;
                clippedHatch.CompoundShape = clippedShape;
                clippedHatch.HatchStyle = source.HatchStyle;
                clippedHatch.CopyAttributes(source);
                // Recalc runs after the plane, shape and style are all set, so the hatch's fill is
                // generated from the final values.
                clippedHatch.Recalc();
                result.Add(clippedHatch);
            }
            catch
            {
                // ignore hatches that cannot be clipped in the current representation
            }
        }

        /// <summary>
        /// Tests the four corners of the object's raw projected extent against the projected
        /// border, and the object counts as contained when none of them is outside. If any corner
        /// is outside, a finer test is tried, but only Text and Dimension have one; every other
        /// object returns false. With a circle this means a small object can fail because its box
        /// corners stick out.
        /// </summary>
        private static bool IsFullyContained(IGeoObject source, Projection projection, Border projectedBorder)
        {
            BoundingRect extent;
            try
            {
                extent = source.GetExtent(projection, ExtentPrecision.Raw);
            }
            catch
            {
                return false;
            }

            // An object with an empty extent is never copied.
            if (extent.IsEmpty())
            {
                return false;
            }

            GeoPoint2D[] corners =
            {
                new GeoPoint2D(extent.Left, extent.Bottom),
                new GeoPoint2D(extent.Right, extent.Bottom),
                new GeoPoint2D(extent.Right, extent.Top),
                new GeoPoint2D(extent.Left, extent.Top)
            };
            foreach (GeoPoint2D corner in corners)
            {
                if (projectedBorder.GetPosition(corner) == Border.Position.Outside)
                {
                    return IsAnnotationGeometryContained(source, projection, projectedBorder);
                }
            }
            return true;
        }

        /// <summary>
        /// Tests the geometry an annotation actually draws rather than its box: a text's outline or
        /// a dimension's decomposed parts. Every part must be contained. No parts, or a failure to
        /// get them, means not contained.
        /// </summary>
        private static bool IsAnnotationGeometryContained(IGeoObject source, Projection projection, Border projectedBorder)
        {
            GeoObjectList displayObjects = null;
            try
            {
                if (source is Text text)
                {
                    displayObjects = text.GetOutline();
                }
                else if (source is Dimension)
                {
                    displayObjects = source.Decompose();
                }
            }
            catch
            {
                displayObjects = null;
            }

            if (displayObjects == null || displayObjects.Count == 0)
            {
                return false;
            }

            foreach (IGeoObject displayObject in displayObjects)
            {
                if (displayObject is Text text)
                {
                    if (!IsAnnotationGeometryContained(text, projection, projectedBorder))
                    {
                        return false;
                    }
                    continue;
                }

                // A block inside the decomposition is opened one level, and its children go
                // through IsDisplayObjectContained; a block nested deeper goes to the corner test
                // there.
                if (displayObject is Block || displayObject is BlockRef)
                {
                    GeoObjectList children;
                    try { children = displayObject.Decompose(); }
                    catch { return false; }
                    foreach (IGeoObject child in children)
                    {
                        if (!IsDisplayObjectContained(child, projection, projectedBorder))
                        {
                            return false;
                        }
                    }
                    continue;
                }

                if (!IsDisplayObjectContained(displayObject, projection, projectedBorder))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Curves are projected into the projection plane and count as contained only when Clip,
        /// called with false, returns no ranges. Other objects use the same four-corner extent test
        /// as IsFullyContained, with no further fallback.
        /// </summary>
        private static bool IsDisplayObjectContained(IGeoObject item, Projection projection, Border projectedBorder)
        {
            if (item is Text text)
            {
                return IsAnnotationGeometryContained(text, projection, projectedBorder);
            }

            if (item is ICurve curve)
            {
                ICurve2D projectedCurve;
                try { projectedCurve = curve.GetProjectedCurve(projection.ProjectionPlane); }
                catch { return false; }
                if (projectedCurve == null)
                {
                    return false;
                }
                try { return projectedBorder.Clip(projectedCurve, false).Length == 0; }
                catch { return false; }
            }

            BoundingRect extent;
            try { extent = item.GetExtent(projection, ExtentPrecision.Raw); }
            catch { return false; }
            if (extent.IsEmpty())
            {
                return false;
            }
            GeoPoint2D[] corners =
            {
                new GeoPoint2D(extent.Left, extent.Bottom),
                new GeoPoint2D(extent.Right, extent.Bottom),
                new GeoPoint2D(extent.Right, extent.Top),
                new GeoPoint2D(extent.Left, extent.Top)
            };
            foreach (GeoPoint2D corner in corners)
            {
                if (projectedBorder.GetPosition(corner) == Border.Position.Outside)
                {
                    return false;
                }
            }
            return true;
        }
    }

    /// <summary>
    /// Interactive command that draws the clipping boundary, builds the clipped preview, and then
    /// moves it to the clicked destination.
    /// </summary>
    public sealed class ClipCopy2DAction : ConstructAction
    {
        private enum CommandState { FirstBoundaryPoint, SecondBoundaryPoint, Destination }

        /// <summary>
        /// The preview block is the action's active object; boundaryFeedback shows the rubber-band
        /// outline while the boundary is being drawn.
        /// </summary>
        private readonly ClipCopy2DBoundaryMode boundaryMode;
        private readonly GeoObjectList preselectedObjects;
        private readonly Block previewBlock;
        private readonly Block boundaryFeedback;
        private CommandState state;
        /// <summary>
        /// drawingPlane and projection are captured at the first click, so later clicks and the
        /// clipping all use the same plane even if the view's plane changes in between.
        /// </summary>
        private Plane drawingPlane;
        private Projection projection;
        /// <summary>
        /// Boundary points in 2D coordinates of drawingPlane.
        /// </summary>
        private GeoPoint2D firstPoint, secondPoint;
        /// <summary>
        /// Global position of the border extent's center, which is the anchor that the destination
        /// click is measured from.
        /// </summary>
        private GeoPoint boundaryCenter;
        /// <summary>
        /// Translation already applied to the preview block, so each mouse move applies only the
        /// difference.
        /// </summary>
        private GeoVector previewOffset;
        private Border clippingBorder;

        public ClipCopy2DAction(ClipCopy2DBoundaryMode boundaryMode, GeoObjectList preselectedObjects = null)
        {
            this.boundaryMode = boundaryMode;
            this.preselectedObjects = preselectedObjects != null
                ? new GeoObjectList(preselectedObjects)
                : new GeoObjectList();
            previewBlock = Block.Construct();
            boundaryFeedback = Block.Construct();
        }

        public override string GetID() => boundaryMode == ClipCopy2DBoundaryMode.Circle
            ? "MenuId.IxviTo.ClipCopy.Circle" : "MenuId.IxviTo.ClipCopy.Rectangle";

        /// <summary>
        /// Registers the preview block and feedback block and resets to the first-point state. This
        /// runs each time the action starts.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = boundaryMode == ClipCopy2DBoundaryMode.Circle
                ? "IxviTo.ClipCopy.Circle" : "IxviTo.ClipCopy.Rectangle";
            ShowAttributes = false;
            ShowActiveObject = true;
            DisassembleBlock = true;
            ActiveObject = previewBlock;
            FeedBack.Add(boundaryFeedback);
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Cross");
            state = CommandState.FirstBoundaryPoint;
            previewOffset = GeoVector.NullVector;
            InputContainer inputContainer = new InputContainer(TitleId);
            inputContainer.SetShowProperties(new StringProperty("", TitleId + ".Help"));
            SetInput(inputContainer);
            base.OnSetAction();
        }

        /// <summary>
        /// In the second state the boundary outline follows the mouse; in the destination state the
        /// preview follows it. Otherwise the base class handles the move.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView view)
        {
            if (view == null)
            {
                return;
            }

            GeoPoint mousePoint = SnapToDrawingPlane(e, view);
            if (state == CommandState.SecondBoundaryPoint)
            {
                secondPoint = drawingPlane.Project(mousePoint);
                UpdateBoundaryFeedback();
                view.InvalidateAll();
            }
            else if (state == CommandState.Destination)
            {
                UpdatePlacement(mousePoint);
                view.InvalidateAll();
            }
            else
            {
                base.OnMouseMove(e, view);
            }
        }

        /// <summary>
        /// Only left clicks advance the state; other buttons go to the base class.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView view)
        {
            if (e.Button != MouseButtons.Left)
            {
                base.OnMouseUp(e, view);
                return;
            }
            if (view == null)
            {
                return;
            }

            GeoPoint mousePoint = SnapToDrawingPlane(e, view);
            switch (state)
            {
                case CommandState.FirstBoundaryPoint:
                    drawingPlane = view.Projection.DrawingPlane;
                    projection = view.Projection;
                    firstPoint = drawingPlane.Project(mousePoint);
                    secondPoint = firstPoint;
                    state = CommandState.SecondBoundaryPoint;
                    UpdateBoundaryFeedback();
                    view.InvalidateAll();
                    break;

                case CommandState.SecondBoundaryPoint:
                    secondPoint = drawingPlane.Project(mousePoint);
                    clippingBorder = MakeBoundary(firstPoint, secondPoint);
                    // A degenerate boundary (zero radius, or zero width or height) ignores the
                    // click and stays in the second-point state so the user can click again.
                    if (clippingBorder == null)
                    {
                        break;
                    }
                    UpdateBoundaryFeedback();
                    // If nothing survives clipping, the user is told and the command returns to
                    // the first point instead of ending.
                    if (!BuildPreview(view))
                    {
                        Frame.UIService.ShowMessageBox(
                            StringTable.GetString("IxviTo.ClipCopy.NoObjects"),
                            StringTable.GetString(TitleId),
                            MessageBoxButtons.OK);
                        ResetBoundary();
                        view.InvalidateAll();
                        break;
                    }
                    // For a circle this is its center; for a rectangle it is the middle of the
                    // rectangle.
                    boundaryCenter = drawingPlane.ToGlobal(clippingBorder.Extent.GetCenter());
                    previewOffset = GeoVector.NullVector;
                    // The outline feedback is cleared because the preview already carries its own
                    // copy of the boundary.
                    boundaryFeedback.Set(new GeoObjectList());
                    state = CommandState.Destination;
                    view.InvalidateAll();
                    break;

                case CommandState.Destination:
                    UpdatePlacement(mousePoint);
                    // The destination click applies the final offset before OnDone ends the
                    // action.
                    base.OnDone();
                    break;
            }
        }

        /// <summary>
        /// Snaps the mouse point, then projects it onto the plane and back to 3D, so snapped points
        /// off the plane are flattened onto it. Before the first click drawingPlane is not set yet,
        /// so the view's current drawing plane is used.
        /// </summary>
        private GeoPoint SnapToDrawingPlane(MouseEventArgs e, IView view)
        {
            GeoPoint result = SnapPoint(e, view, out _);
            Plane activePlane = state == CommandState.FirstBoundaryPoint
                ? view.Projection.DrawingPlane : drawingPlane;
            return activePlane.ToGlobal(activePlane.Project(result));
        }

        /// <summary>
        /// For a circle, first is the center and the distance to second (the | operator) is the
        /// radius. For a rectangle, the corners are put in order: (5,2) and (1,4) give left 1,
        /// right 5, bottom 2, top 4. It returns null for zero size.
        /// </summary>
        private Border MakeBoundary(GeoPoint2D first, GeoPoint2D second)
        {
            if (boundaryMode == ClipCopy2DBoundaryMode.Circle)
            {
                double radius = first | second;
                if (radius <= Precision.eps)
                {
                    return null;
                }
                return Border.MakeCircle(first, radius);
            }

            double left = Math.Min(first.x, second.x);
            double right = Math.Max(first.x, second.x);
            double bottom = Math.Min(first.y, second.y);
            double top = Math.Max(first.y, second.y);
            if (right - left <= Precision.eps || top - bottom <= Precision.eps)
            {
                return null;
            }
            return Border.MakeRectangle(new BoundingRect(left, bottom, right, top));
        }

        /// <summary>
        /// Rebuilt on every move; a null border yields an empty list, which clears the previous
        /// outline.
        /// </summary>
        private void UpdateBoundaryFeedback()
        {
            Border border = MakeBoundary(firstPoint, secondPoint);
            GeoObjectList feedbackObjects = new GeoObjectList();
            if (border != null)
            {
                IGeoObject boundaryObject = border.AsPath().MakeGeoObject(drawingPlane);
                if (boundaryObject is IColorDef colorful)
                {
                    Color feedbackColor = Frame.GetColorSetting("Colors.Feedback", Color.DarkGray);
                    colorful.ColorDef = new ColorDef("", feedbackColor);
                }
                if (boundaryObject != null)
                {
                    feedbackObjects.Add(boundaryObject);
                }
            }
            boundaryFeedback.Set(feedbackObjects);
        }

        /// <summary>
        /// Preselected objects take precedence; visible objects are collected only when nothing was
        /// preselected. The boundary copy gets the project's default attributes and is placed
        /// together with the clipped pieces.
        /// </summary>
        private bool BuildPreview(IView view)
        {
            GeoObjectList candidates = preselectedObjects.Count > 0
                ? new GeoObjectList(preselectedObjects) : CollectVisibleCandidates(view);
            GeoObjectList clippedObjects = ClipCopy2DSupport.CreateClippedCopies(
                candidates, drawingPlane, projection, clippingBorder);
            if (clippedObjects.Count == 0)
            {
                return false;
            }

            IGeoObject boundaryCopy = clippingBorder.AsPath().MakeGeoObject(drawingPlane);
            if (boundaryCopy != null)
            {
                Frame.Project.SetDefaults(boundaryCopy);
                clippedObjects.Add(boundaryCopy);
            }
            previewBlock.Set(clippedObjects);
            return true;
        }

        /// <summary>
        /// Picks objects by the projected border's bounding rectangle, so for a circle, objects in
        /// the box corners are candidates too; the exact clipping decides later what is kept.
        /// </summary>
        private GeoObjectList CollectVisibleCandidates(IView view)
        {
            Wintellect.PowerCollections.Set<Layer> visibleLayers = null;
            if (view.ProjectedModel != null)
            {
                Layer[] projectedVisibleLayers = view.ProjectedModel.GetVisibleLayers();
                if (projectedVisibleLayers != null)
                {
                    visibleLayers = new Wintellect.PowerCollections.Set<Layer>(projectedVisibleLayers);
                }
            }

            Border candidateBorder;
            try { candidateBorder = clippingBorder.Project(drawingPlane, projection.ProjectionPlane); }
            catch { candidateBorder = clippingBorder; }
            return view.Model.GetObjectsFromRect(
                candidateBorder.Extent, projection, visibleLayers, PickMode.normal, null);
        }

        /// <summary>
        /// Moves the preview by the change since the last call. With center (0,0,0), previous
        /// offset (3,0,0) and mouse at (5,1,0), the total is (5,1,0), the delta (2,1,0) is applied,
        /// and the stored offset becomes (5,1,0).
        /// </summary>
        private void UpdatePlacement(GeoPoint destination)
        {
            GeoVector totalOffset = destination - boundaryCenter;
            GeoVector delta = totalOffset - previewOffset;
            if (!delta.IsNullVector())
            {
                previewBlock.Modify(ModOp.Translate(delta));
            }
            previewOffset = totalOffset;
        }

        /// <summary>
        /// Clears the preview, the feedback and the border, and returns to the first-point state,
        /// which allows a new boundary to be drawn.
        /// </summary>
        private void ResetBoundary()
        {
            previewBlock.Set(new GeoObjectList());
            boundaryFeedback.Set(new GeoObjectList());
            clippingBorder = null;
            previewOffset = GeoVector.NullVector;
            state = CommandState.FirstBoundaryPoint;
        }
    }
}
