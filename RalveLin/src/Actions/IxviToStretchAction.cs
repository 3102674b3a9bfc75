/*
 * Runs an interactive stretch command. First the user drags one or more selection windows in the
 * pixel coordinates of a view. Then the user picks a base point and a destination point, or types
 * a distance. Each collected object then moves only its points that lie in the windows, by the
 * vector from base to destination. Releasing the second corner stores that window, adds the model
 * objects it picks to originals with a clone in previewBlock, and toggles their endpoints or
 * vertices in selectedControlPoints, which are painted as markers. While the destination is
 * chosen, UpdatePreview rebuilds the preview clones with the current vector. The final click,
 * Finish or OnDone runs ExecuteStretchAndFinish, which sends clones of the originals through the
 * same StretchObject dispatch and writes the results back into the model inside an undo frame. The
 * Step field sets the order of input, and collectCurrentWindowOnly and activeView are shared state
 * that every point-in-window test reads.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Point = System.Drawing.Point;

namespace RalveLin.Actions
{
    /// <summary>
    /// Most members keep the rule that previewBlock.Item(i) is the preview of originals[i]. Code
    /// that removes from one list removes the same index from the other, and adding a new original
    /// also adds its clone, so index-based copying in ResetPreview pairs the right objects.
    /// </summary>
    public class IxviToStretchAction : ConstructAction
    {
        /// <summary>
        /// Normal order: FirstCorner, then SecondCorner, then back to FirstCorner for each further
        /// window. Finish moves to BasePoint, a base click moves to DestinationPoint, and running
        /// the stretch sets Done. Focusing the base or destination input during window selection
        /// can also jump straight to BasePoint or DestinationPoint. Done blocks
        /// PrepareDestinationInput and a second ExecuteStretchAndFinish.
        /// </summary>
        private enum Step
        {
            FirstCorner = 0,
            SecondCorner = 1,
            BasePoint = 2,
            DestinationPoint = 3,
            Done = 4
        }

        /// <summary>
        /// The model objects to be stretched. ApplyStretchToOriginals may replace an entry with a
        /// new object that it has put into the model in place of the old one.
        /// </summary>
        private readonly GeoObjectList originals;
        /// <summary>
        /// Shown as ActiveObject while the command runs. Its clones are overwritten or rebuilt on
        /// every preview update, so they never carry lasting changes.
        /// </summary>
        private readonly Block previewBlock;

        /// <summary>
        /// Read by the snap overrides, the mouse handlers and UpdatePreview to decide how the
        /// current input is treated.
        /// </summary>
        private Step currentStep;
        /// <summary>
        /// The view whose projection the stretch tests use. It is updated on every mouse move and
        /// click, so a stretch started in one view and finished in another uses the last view.
        /// </summary>
        private IView activeView;

        /// <summary>
        /// Window corners in the pixel space of the view that received the clicks.
        /// GetStretchDeviceRectangle always builds the current window from these two points.
        /// </summary>
        private Point firstCornerDevice;
        private Point secondCornerDevice;
        /// <summary>
        /// Set to true once a window has been stored. Until then CollectOriginalsFromStretchWindow,
        /// the extent tests and the stored-window branch of DevicePointInsideStretchRect refuse to
        /// match anything.
        /// </summary>
        private bool stretchRectValid;
        private GeoPoint firstCornerWorld;
        private GeoPoint secondCornerWorld;

        /// <summary>
        /// basePoint and destinationPoint are world points from the inputs. stretchVector is
        /// destination minus base. A null stretchVector means nothing is applied to the preview or
        /// to the model.
        /// </summary>
        private GeoPoint basePoint;
        private GeoPoint destinationPoint;
        private GeoVector stretchVector;

        private GeoPointInput firstCornerInput;
        private GeoPointInput secondCornerInput;
        private GeoPointInput basePointInput;
        private GeoPointInput destinationPointInput;
        private LengthInput distanceInput;
        /// <summary>
        /// Direction for a typed distance. It comes from the last pointer position over the
        /// distance input or from the last destination point, and it is reset whenever a new base
        /// point is set. When it is null, SetStretchDistance uses the drawing plane's X direction
        /// instead.
        /// </summary>
        private GeoVector distanceDirection;

        /// <summary>
        /// Every completed window, already grown by DeviceTolerance. Outside collection, a point or
        /// object counts when it falls in any of them, so several windows act as one combined
        /// selection.
        /// </summary>
        private readonly List<Rectangle> stretchDeviceRectangles;
        /// <summary>
        /// World points toggled on by windows. A point caught again by a later window is removed.
        /// When this list is non-empty, DevicePointInsideStretchRect matches points by membership
        /// in it rather than by the windows.
        /// </summary>
        private readonly List<GeoPoint> selectedControlPoints;
        /// <summary>
        /// One fixed, optional GeoPointInput per selected control point. They are rebuilt after
        /// every window so the input list shows the selection.
        /// </summary>
        private readonly List<GeoPointInput> controlPointInputs;
        private readonly List<Line> controlPointFeedbackLines;
        /// <summary>
        /// Points already toggled while collecting the current window. It is cleared at the start
        /// of each collection, so a corner shared by two lines toggles only once per window instead
        /// of switching on and then off again.
        /// </summary>
        private readonly List<GeoPoint> currentWindowProcessedControlPoints;
        /// <summary>
        /// True only during CollectOriginalsFromStretchWindow. It makes the point and rectangle
        /// tests use the current window alone, so earlier windows and the control point list do not
        /// change which objects a new window picks.
        /// </summary>
        private bool collectCurrentWindowOnly;

        /// <summary>
        /// The four edges of the rubber band rectangle drawn while the second corner is pending.
        /// Hiding them means collapsing each one to a zero-length line at the origin.
        /// </summary>
        private Line rectLine1;
        private Line rectLine2;
        private Line rectLine3;
        private Line rectLine4;
        /// <summary>
        /// Line from the base point to the destination point. It is redrawn in UpdatePreview and
        /// SetBasePoint.
        /// </summary>
        private Line feedbackLine;

        /// <summary>
        /// Margin in pixels added on each side of a window. The code takes the ceiling, which gives
        /// 3. Object extents are grown by that plus 2, which gives 5 pixels.
        /// </summary>
        private const double DeviceTolerance = 3.0;
        private const double ControlPointHighlightScale = 1.2;

        /// <summary>
        /// Walks from the object up its owner chain while the owners are geo objects. It returns
        /// false as soon as an object is hidden or sits on a layer the view does not show. The
        /// guard limits the walk to 64 levels, and an object that owns itself ends it. With a null
        /// view only IsVisible is checked.
        /// </summary>
        private static bool IsObjectVisibleInView(IView view, IGeoObject geoObject)
        {
            IGeoObject current = geoObject;
            int guard = 0;
            while (current != null && guard++ < 64)
            {
                if (!current.IsVisible) return false;

                Layer layer = current.Layer;
                if (view != null && layer != null)
                {
                    // Layer visibility is asked of the view as an IActionInputView when possible,
                    // otherwise of its projected model. With neither available, the layer counts
                    // as visible.
                    IActionInputView actionView = view as IActionInputView;
                    bool visibleInLayer = actionView != null
                        ? actionView.IsLayerVisible(layer)
                        : (view.ProjectedModel == null || view.ProjectedModel.IsLayerVisible(layer));

                    if (!visibleInLayer) return false;
                }

                // An owner that is not a geo object (a Model, for example) becomes null here,
                // which ends the loop with a true result.
                IGeoObject parent = current.Owner as IGeoObject;
                if (parent == current) break;
                current = parent;
            }

            return true;
        }

        /// <summary>
        /// An object is eligible when it is non-null, visible through every owner in the given
        /// view, and not on a layer that FilterList reports as locked.
        /// </summary>
        private static bool CanStretchObject(IView view, IGeoObject geoObject)
        {
            return geoObject != null &&
                   IsObjectVisibleInView(view, geoObject) &&
                   !FilterList.IsOnLockedLayer(geoObject);
        }

        /// <summary>
        /// Drops originals that are no longer eligible in the given view.
        /// </summary>
        private void RemoveIneligibleOriginals(IView view)
        {
            // Runs backwards so that removing index i does not shift the indices still to be
            // visited.
            for (int i = originals.Count - 1; i >= 0; --i)
            {
                if (!CanStretchObject(view, originals[i]))
                {
                    originals.Remove(i);
                    // Removes the clone at the same index so previewBlock stays aligned with
                    // originals. The guard covers a preview that is shorter than the list.
                    if (i < previewBlock.Count) previewBlock.Remove(i);
                }
            }
        }

        /// <summary>
        /// Starts with the eligible objects of the incoming selection and one preview clone each.
        /// No view is known yet, so visibility is checked without layer tests here, and OnSetAction
        /// checks again against the active view.
        /// </summary>
        public IxviToStretchAction(GeoObjectList selectedObjects)
        {
            originals = new GeoObjectList();
            previewBlock = Block.Construct();
            stretchDeviceRectangles = new List<Rectangle>();
            selectedControlPoints = new List<GeoPoint>();
            controlPointInputs = new List<GeoPointInput>();
            controlPointFeedbackLines = new List<Line>();
            currentWindowProcessedControlPoints = new List<GeoPoint>();
            collectCurrentWindowOnly = false;

            if (selectedObjects != null)
            {
                foreach (IGeoObject go in selectedObjects)
                {
                    if (!CanStretchObject(null, go)) continue;

                    originals.AddUnique(go);
                    previewBlock.Add(go.Clone());
                }
            }

            // Every command begins in window selection with no stored window and a zero vector, so
            // nothing can be applied before a destination exists.
            currentStep = Step.FirstCorner;
            stretchRectValid = false;
            stretchVector = GeoVector.NullVector;
        }

        public override string GetID()
        {
            return "IxviTo.Stretch";
        }

        /// <summary>
        /// Builds the feedback geometry and the inputs when the action becomes active. Originals
        /// are filtered against the active view before the preview is shown. SetInput runs before
        /// base.OnSetAction, and the marker painter is registered afterwards.
        /// </summary>
        public override void OnSetAction()
        {
            activeView = Frame != null ? Frame.ActiveView : null;
            RemoveIneligibleOriginals(activeView);

            TitleId = "IxviTo.Stretch";
            ActiveObject = previewBlock;
            ResetSnapCursor();

            // The base to destination line uses the feedback color from settings, with DarkGray as
            // the default. The rectangle edges use a fixed cyan so the window stands out.
            Color feedbackColor = Frame.GetColorSetting("Colors.Feedback", Color.DarkGray);
            ColorDef feedbackColorDef = new ColorDef("", feedbackColor);

            rectLine1 = Line.Construct();
            rectLine2 = Line.Construct();
            rectLine3 = Line.Construct();
            rectLine4 = Line.Construct();
            feedbackLine = Line.Construct();

            ColorDef strongColor = new ColorDef("", Color.Cyan);
            rectLine1.ColorDef = strongColor;
            rectLine2.ColorDef = strongColor;
            rectLine3.ColorDef = strongColor;
            rectLine4.ColorDef = strongColor;
            feedbackLine.ColorDef = feedbackColorDef;

            FeedBack.Add(rectLine1);
            FeedBack.Add(rectLine2);
            FeedBack.Add(rectLine3);
            FeedBack.Add(rectLine4);
            FeedBack.Add(feedbackLine);
            // Collapses all five lines so nothing is visible before the first click.
            ResetFeedbackLines();

            firstCornerInput = new GeoPointInput("IxviTo.Stretch.FirstCorner");
            secondCornerInput = new GeoPointInput("IxviTo.Stretch.SecondCorner");
            basePointInput = new GeoPointInput("IxviTo.Stretch.BasePoint");
            destinationPointInput = new GeoPointInput("IxviTo.Stretch.DestinationPoint");

            // The click handler, not only SetGeoPointEvent, drives the step change: releasing the
            // button over the base input moves the command on to the destination.
            basePointInput.SetGeoPointEvent += new GeoPointInput.SetGeoPointDelegate(SetBasePoint);
            basePointInput.MouseClickEvent += new MouseClickDelegate(BasePointMouseClick);
            basePointInput.DefinesBasePoint = true;

            destinationPointInput.SetGeoPointEvent += new GeoPointInput.SetGeoPointDelegate(SetDestinationPoint);
            destinationPointInput.MouseClickEvent += new MouseClickDelegate(DestinationPointMouseClick);

            // Optional length input. Its three events read the current distance, apply a typed
            // distance along distanceDirection, and record the direction while the pointer moves.
            distanceInput = new LengthInput("IxviTo.Stretch.Distance");
            distanceInput.GetLengthEvent += new LengthInput.GetLengthDelegate(GetStretchDistance);
            distanceInput.SetLengthEvent += new LengthInput.SetLengthDelegate(SetStretchDistance);
            distanceInput.CalculateLengthEvent += new LengthInput.CalculateLengthDelegate(CalculateStretchDistance);
            distanceInput.Optional = true;

            firstCornerInput.Optional = false;
            secondCornerInput.Optional = false;
            basePointInput.Optional = false;
            destinationPointInput.Optional = false;

            // Initial input order: first corner, second corner, base, destination, distance. After
            // each window, RebuildInputListForMultipleControlPoints puts the control point inputs
            // between the corners and the base point.
            SetInput(new object[] 
            {
                firstCornerInput,
                secondCornerInput,
                basePointInput,
                destinationPointInput,
                distanceInput
            });

            base.OnSetAction();
            RegisterControlPointMarkerPaintHandler();
            SetFocus(firstCornerInput, true);
        }

        /// <summary>
        /// Puts the marker painter on the Active drawing aspect of every view that is an
        /// IActionInputView. The unregister method removes it from the same set of views.
        /// </summary>
        private void RegisterControlPointMarkerPaintHandler()
        {
            if (Frame == null) return;

            foreach (IView view in Frame.AllViews)
            {
                if (view is IActionInputView)
                {
                    view.SetPaintHandler(PaintBuffer.DrawingAspect.Active, OnRepaintControlPointMarkers);
                }
            }
        }

        private void UnregisterControlPointMarkerPaintHandler()
        {
            if (Frame == null) return;

            foreach (IView view in Frame.AllViews)
            {
                if (view is IActionInputView)
                {
                    // A new delegate for the same method on this instance compares equal to the
                    // registered one, which lets the handler be matched for removal.
                    view.RemovePaintHandler(PaintBuffer.DrawingAspect.Active, new PaintView(OnRepaintControlPointMarkers));
                }
            }
        }

        /// <summary>
        /// Draws a plus, an X and a square outline, all centred on (x, y) and reaching size pixels
        /// in each direction. For example, size 6 at (100, 50) gives a square from (94, 44) to
        /// (106, 56).
        /// </summary>
        private void DrawControlPointMarker(IPaintTo3D paint, int x, int y, int size)
        {
            paint.Line2D(x - size, y, x + size, y);
            paint.Line2D(x, y - size, x, y + size);

            paint.Line2D(x - size, y - size, x + size, y + size);
            paint.Line2D(x + size, y - size, x - size, y + size);

            paint.Line2D(x - size, y - size, x + size, y - size);
            paint.Line2D(x + size, y - size, x + size, y + size);
            paint.Line2D(x + size, y + size, x - size, y + size);
            paint.Line2D(x - size, y + size, x - size, y - size);
        }

        /// <summary>
        /// Paints every selected control point in screen space. Four black copies, shifted one
        /// pixel left, right, up and down and one pixel larger, form an outline, and the magenta
        /// marker is drawn over them.
        /// </summary>
        private void OnRepaintControlPointMarkers(System.Drawing.Rectangle extent, IView view, IPaintTo3D paint)
        {
            if (view == null || view.Projection == null || paint == null) return;
            if (selectedControlPoints == null || selectedControlPoints.Count == 0) return;

            // This always evaluates to 6, since 6.0 rounds to 6 and is larger than 4.
            int size = Math.Max(4, (int)Math.Round(6.0));

            // PushState pairs with PopState in the finally block, so the z-buffer, line width and
            // pattern settings return to the caller's values even if a projection throws.
            paint.PushState();
            try
            {
                // Depth testing is off so that the markers show even where model geometry is in
                // front of the point.
                paint.UseZBuffer(false);
                paint.SetLineWidth(null);
                paint.SetLinePattern(null, 0);

                for (int i = 0; i < selectedControlPoints.Count; ++i)
                {
                    PointF sp = view.Projection.ProjectF(selectedControlPoints[i]);
                    int x = (int)Math.Round(sp.X);
                    int y = (int)Math.Round(sp.Y);

                    paint.SetColor(Color.Black, 0);
                    DrawControlPointMarker(paint, x - 1, y, size + 1);
                    DrawControlPointMarker(paint, x + 1, y, size + 1);
                    DrawControlPointMarker(paint, x, y - 1, size + 1);
                    DrawControlPointMarker(paint, x, y + 1, size + 1);

                    paint.SetColor(Color.Magenta, 0);
                    DrawControlPointMarker(paint, x, y, size);
                }
            }
            finally
            {
                paint.PopState();
            }
        }

        /// <summary>
        /// Maps a pixel onto the view's drawing plane without snapping. Without a view or
        /// projection it returns the origin, which the callers use as if it were a real point.
        /// </summary>
        private GeoPoint RawWorldPoint(IView view, Point p)
        {
            if (view != null && view.Projection != null)
            {
                return view.Projection.DrawingPlanePoint(p);
            }

            return GeoPoint.Origin;
        }

        /// <summary>
        /// During window selection snapping is bypassed: the raw drawing plane point is returned
        /// and DidNotSnap is reported, so the corners follow the pointer exactly. In later steps
        /// the base snapping runs, and the cursor goes back to the arrow when nothing snapped.
        /// </summary>
        public override GeoPoint SnapPoint(MouseEventArgs e, IView vw, out SnapPointFinder.DidSnapModes DidSnap)
        {
            if (currentStep == Step.FirstCorner || currentStep == Step.SecondCorner)
            {
                DidSnap = SnapPointFinder.DidSnapModes.DidNotSnap;
                ResetSnapCursor();
                return RawWorldPoint(vw, new Point(e.X, e.Y));
            }

            GeoPoint result = base.SnapPoint(e, vw, out DidSnap);

            if (DidSnap == SnapPointFinder.DidSnapModes.DidNotSnap)
            {
                ResetSnapCursor();
            }

            return result;
        }

        /// <summary>
        /// Same rule as the overload above, for snapping relative to a base point.
        /// </summary>
        public override GeoPoint SnapPoint(MouseEventArgs e, GeoPoint basePointForSnap, IView vw, out SnapPointFinder.DidSnapModes DidSnap)
        {
            if (currentStep == Step.FirstCorner || currentStep == Step.SecondCorner)
            {
                DidSnap = SnapPointFinder.DidSnapModes.DidNotSnap;
                ResetSnapCursor();
                return RawWorldPoint(vw, new Point(e.X, e.Y));
            }

            GeoPoint result = base.SnapPoint(e, basePointForSnap, vw, out DidSnap);

            if (DidSnap == SnapPointFinder.DidSnapModes.DidNotSnap)
            {
                ResetSnapCursor();
            }

            return result;
        }

        /// <summary>
        /// Sets the arrow cursor both through the action and directly on the active view's canvas.
        /// Exceptions from either attempt are swallowed, so a cursor failure cannot interrupt input
        /// handling.
        /// </summary>
        private void ResetSnapCursor()
        {
            try
            {
                this.SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Arrow");
            }
            catch
            {
            }

            try
            {
                if (Frame != null && Frame.ActiveView != null && Frame.ActiveView.Canvas != null)
                {
                    Frame.ActiveView.Canvas.Cursor = "Arrow";
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Called when the base input receives a point. The destination starts at the base, so the
        /// stretch vector is zero and the preview shows the originals unchanged until a destination
        /// is chosen.
        /// </summary>
        private void SetBasePoint(GeoPoint p)
        {
            basePoint = p;

            destinationPoint = p;
            distanceDirection = GeoVector.NullVector;

            // Unfixing the destination and distance inputs lets them accept new values after the
            // base has changed.
            if (destinationPointInput != null)
            {
                destinationPointInput.Fixed = false;
            }

            if (distanceInput != null)
            {
                distanceInput.Fixed = false;
            }

            if (feedbackLine != null)
            {
                feedbackLine.SetTwoPoints(basePoint, destinationPoint);
            }
        }

        /// <summary>
        /// Handles a click on the base input; only the button release counts.
        /// </summary>
        private void BasePointMouseClick(bool up, GeoPoint mousePosition, IView view)
        {
            if (!up) return;

            activeView = view;
            basePoint = mousePosition;
            destinationPoint = mousePosition;
            // Also stores the point as the action's BasePoint, the field the base class exposes
            // for relative input.
            BasePoint = mousePosition;
            distanceDirection = GeoVector.NullVector;

            if (distanceInput != null)
            {
                distanceInput.Fixed = false;
            }

            // The step is set and the base input fixed before PrepareDestinationInput runs,
            // because that method refuses to work until the base input is fixed.
            currentStep = Step.DestinationPoint;

            if (basePointInput != null)
            {
                basePointInput.Fixed = true;
            }

            PrepareDestinationInput();

            if (destinationPointInput != null)
            {
                destinationPointInput.Fixed = false;
                ResetSnapCursor();
                SetFocus(destinationPointInput, true);
            }

            // With destination equal to base the vector is zero, so this restores the clones and
            // places the feedback line at the base point.
            UpdatePreview();

            if (view != null)
            {
                view.InvalidateAll();
            }
        }

        /// <summary>
        /// Called when the destination input receives a point. It does nothing until the base input
        /// is fixed.
        /// </summary>
        private void SetDestinationPoint(GeoPoint p)
        {
            if (!PrepareDestinationInput()) return;

            destinationPoint = p;
            // Keeps the direction so that a distance typed afterwards is applied along the line
            // towards this point.
            distanceDirection = p - basePoint;
            UpdatePreview();

            // Shows the new base to destination length in the distance input.
            distanceInput?.RefreshValueFromSource();
        }

        /// <summary>
        /// Gate for every destination handler. It refuses after Done or while the base input is not
        /// fixed. On success it fixes both corner inputs and sets the step to DestinationPoint,
        /// which UpdatePreview needs before it applies any vector.
        /// </summary>
        private bool PrepareDestinationInput()
        {
            if (currentStep == Step.Done || basePointInput == null || !basePointInput.Fixed)
            {
                return false;
            }

            firstCornerInput.Fixed = true;
            secondCornerInput.Fixed = true;
            currentStep = Step.DestinationPoint;
            return true;
        }

        /// <summary>
        /// Reports the current base to destination length, or 0 while no base point is fixed.
        /// </summary>
        private double GetStretchDistance()
        {
            if (basePointInput == null || !basePointInput.Fixed) return 0.0;

            return (destinationPoint - basePoint).Length;
        }

        /// <summary>
        /// Rejects NaN, infinite values, or a call made before the base is fixed. The direction is
        /// the recorded one, else the active view's drawing plane X direction, else the global X
        /// axis, passed through Norm. For example, base (2, 3, 0), direction (1, 0, 0) and distance
        /// 10 give destination (12, 3, 0). A negative distance points the other way.
        /// </summary>
        private bool SetStretchDistance(double distance)
        {
            if (double.IsNaN(distance) || double.IsInfinity(distance) || !PrepareDestinationInput()) return false;

            GeoVector direction = distanceDirection;
            if (direction.IsNullVector())
            {
                direction = Frame.ActiveView.Projection.DrawingPlane.DirectionX;
            }
            if (direction.IsNullVector()) direction = GeoVector.XAxis;
            direction.Norm();

            destinationPoint = basePoint + distance * direction;
            // Fixing the destination input marks it as given, so OnDone can run the stretch from
            // the typed distance.
            destinationPointInput.Fixed = true;

            UpdatePreview();
            return true;
        }

        /// <summary>
        /// Called with the pointer position while the distance input is active. It records the
        /// direction to the pointer, so that SetStretchDistance uses it, and returns the pointer's
        /// distance from the base point.
        /// </summary>
        private double CalculateStretchDistance(GeoPoint mousePosition)
        {
            if (basePointInput == null || !basePointInput.Fixed) return 0.0;

            distanceDirection = mousePosition - basePoint;
            return distanceDirection.Length;
        }

        /// <summary>
        /// A destination click ends the command. The vector is computed, the preview is updated,
        /// and the stretch runs immediately on the release.
        /// </summary>
        private void DestinationPointMouseClick(bool up, GeoPoint mousePosition, IView view)
        {
            if (!up || !PrepareDestinationInput()) return;

            activeView = view;
            destinationPoint = mousePosition;

            if (destinationPointInput != null)
            {
                destinationPointInput.Fixed = true;
            }

            stretchVector = destinationPoint - basePoint;
            UpdatePreview();

            ExecuteStretchAndFinish();
        }

        /// <summary>
        /// Collapses the rectangle edges and the base to destination line to zero length at the
        /// origin.
        /// </summary>
        private void ResetFeedbackLines()
        {
            GeoPoint p = GeoPoint.Origin;
            if (rectLine1 != null) rectLine1.SetTwoPoints(p, p);
            if (rectLine2 != null) rectLine2.SetTwoPoints(p, p);
            if (rectLine3 != null) rectLine3.SetTwoPoints(p, p);
            if (rectLine4 != null) rectLine4.SetTwoPoints(p, p);
            if (feedbackLine != null) feedbackLine.SetTwoPoints(p, p);
        }

        /// <summary>
        /// Unlike ResetFeedbackLines, this keeps the base to destination line, so hiding the window
        /// does not erase that feedback.
        /// </summary>
        private void HideSelectionRectangleFeedback()
        {
            GeoPoint p = GeoPoint.Origin;
            if (rectLine1 != null) rectLine1.SetTwoPoints(p, p);
            if (rectLine2 != null) rectLine2.SetTwoPoints(p, p);
            if (rectLine3 != null) rectLine3.SetTwoPoints(p, p);
            if (rectLine4 != null) rectLine4.SetTwoPoints(p, p);
        }

        /// <summary>
        /// Acts only while the second corner is pending. It sorts the two pixel corners, maps the
        /// four rectangle corners onto the drawing plane and sets the edges. For example, (200, 40)
        /// and (100, 120) give edges through (100, 40), (200, 40), (200, 120) and (100, 120).
        /// </summary>
        private void UpdateRectangleFeedback(IView view, Point currentDevice)
        {
            if (currentStep != Step.SecondCorner || rectLine1 == null || view == null) return;

            Point p1 = firstCornerDevice;
            Point p2 = currentDevice;

            int minX = Math.Min(p1.X, p2.X);
            int maxX = Math.Max(p1.X, p2.X);
            int minY = Math.Min(p1.Y, p2.Y);
            int maxY = Math.Max(p1.Y, p2.Y);

            GeoPoint c1 = RawWorldPoint(view, new Point(minX, minY));
            GeoPoint c2 = RawWorldPoint(view, new Point(maxX, minY));
            GeoPoint c3 = RawWorldPoint(view, new Point(maxX, maxY));
            GeoPoint c4 = RawWorldPoint(view, new Point(minX, maxY));

            rectLine1.SetTwoPoints(c1, c2);
            rectLine2.SetTwoPoints(c2, c3);
            rectLine3.SetTwoPoints(c3, c4);
            rectLine4.SetTwoPoints(c4, c1);
        }

        /// <summary>
        /// Two points count as the same control point when the | operator (their distance, as used
        /// elsewhere in this class) is below 100 times Precision.eps. Any exception counts as
        /// different.
        /// </summary>
        private bool IsSameControlPoint(GeoPoint a, GeoPoint b)
        {
            try
            {
                return (a | b) < Precision.eps * 100.0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Projects the point and tests it, edges inclusive, against the current window only,
        /// including its 3 pixel margin.
        /// </summary>
        private bool DevicePointInsideCurrentStretchRect(IView view, GeoPoint p)
        {
            if (view == null || view.Projection == null) return false;

            PointF dp = view.Projection.ProjectF(p);
            Rectangle r = GetStretchDeviceRectangle();

            return dp.X >= r.Left && dp.X <= r.Right && dp.Y >= r.Top && dp.Y <= r.Bottom;
        }

        /// <summary>
        /// The tests are tried in order of precedence. While a window is collected, only that
        /// window counts. Otherwise, once control points exist, a point counts only if it matches a
        /// selected control point, whatever window it is in. Otherwise any stored window counts.
        /// With no stored windows, the current corners are used.
        /// </summary>
        private bool DevicePointInsideStretchRect(IView view, GeoPoint p)
        {
            if (view == null || view.Projection == null) return false;

            if (collectCurrentWindowOnly)
            {
                return DevicePointInsideCurrentStretchRect(view, p);
            }

            if (selectedControlPoints != null && selectedControlPoints.Count > 0)
            {
                for (int i = 0; i < selectedControlPoints.Count; ++i)
                {
                    if (IsSameControlPoint(selectedControlPoints[i], p)) return true;
                }
                return false;
            }

            if (!stretchRectValid) return false;

            PointF dp = view.Projection.ProjectF(p);

            if (stretchDeviceRectangles != null && stretchDeviceRectangles.Count > 0)
            {
                for (int i = 0; i < stretchDeviceRectangles.Count; ++i)
                {
                    // Stored rectangles already carry the tolerance from
                    // GetStretchDeviceRectangle, so they are only normalised here and the
                    // margin stays 3 pixels per side.
                    Rectangle rr = InflateDeviceRectangle(stretchDeviceRectangles[i], 0);
                    if (dp.X >= rr.Left && dp.X <= rr.Right && dp.Y >= rr.Top && dp.Y <= rr.Bottom)
                    {
                        return true;
                    }
                }

                return false;
            }

            Rectangle r = GetStretchDeviceRectangle();

            return dp.X >= r.Left && dp.X <= r.Right && dp.Y >= r.Top && dp.Y <= r.Bottom;
        }

        /// <summary>
        /// Builds the current window from the two corner pixels, grown by the tolerance. For
        /// example, corners (100, 50) and (40, 80) give X from 37 to 103 and Y from 47 to 83, so
        /// Rectangle(37, 47, 66, 36). Width and height are at least 1.
        /// </summary>
        private Rectangle GetStretchDeviceRectangle()
        {
            int minX = Math.Min(firstCornerDevice.X, secondCornerDevice.X) - (int)Math.Ceiling(DeviceTolerance);
            int maxX = Math.Max(firstCornerDevice.X, secondCornerDevice.X) + (int)Math.Ceiling(DeviceTolerance);
            int minY = Math.Min(firstCornerDevice.Y, secondCornerDevice.Y) - (int)Math.Ceiling(DeviceTolerance);
            int maxY = Math.Max(firstCornerDevice.Y, secondCornerDevice.Y) + (int)Math.Ceiling(DeviceTolerance);

            if (maxX < minX) { int tmp = minX; minX = maxX; maxX = tmp; }
            if (maxY < minY) { int tmp = minY; minY = maxY; maxY = tmp; }

            return new Rectangle(minX, minY, Math.Max(1, maxX - minX), Math.Max(1, maxY - minY));
        }

        /// <summary>
        /// Stores the current window and marks the window state as valid. Called once per completed
        /// window, before collection.
        /// </summary>
        private void AddCurrentStretchDeviceRectangle()
        {
            Rectangle r = GetStretchDeviceRectangle();

            if (stretchDeviceRectangles != null)
            {
                stretchDeviceRectangles.Add(r);
            }

            stretchRectValid = stretchDeviceRectangles != null && stretchDeviceRectangles.Count > 0;
        }

        private bool HasAnyStretchDeviceRectangle()
        {
            return stretchDeviceRectangles != null && stretchDeviceRectangles.Count > 0;
        }

        /// <summary>
        /// True when inner lies fully within the current window (during collection, or when nothing
        /// is stored) or within any stored window.
        /// </summary>
        private bool DeviceRectangleContainsAnyStretchRect(Rectangle inner)
        {
            if (collectCurrentWindowOnly)
            {
                return DeviceRectangleContains(GetStretchDeviceRectangle(), inner);
            }

            if (!HasAnyStretchDeviceRectangle())
            {
                return DeviceRectangleContains(GetStretchDeviceRectangle(), inner);
            }

            for (int i = 0; i < stretchDeviceRectangles.Count; ++i)
            {
                if (DeviceRectangleContains(InflateDeviceRectangle(stretchDeviceRectangles[i], 0), inner))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Same choice of windows as the containment test, but any overlap counts. The comparisons
        /// are inclusive, so rectangles that only share an edge also count.
        /// </summary>
        private bool DeviceRectangleIntersectsAnyStretchRect(Rectangle inner)
        {
            if (collectCurrentWindowOnly)
            {
                return DeviceRectangleIntersects(GetStretchDeviceRectangle(), inner);
            }

            if (!HasAnyStretchDeviceRectangle())
            {
                return DeviceRectangleIntersects(GetStretchDeviceRectangle(), inner);
            }

            for (int i = 0; i < stretchDeviceRectangles.Count; ++i)
            {
                if (DeviceRectangleIntersects(InflateDeviceRectangle(stretchDeviceRectangles[i], 0), inner))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Converts the current window into a 2D world rectangle for HitTest, passing left, right,
        /// bottom and top to the projection in that order.
        /// </summary>
        private BoundingRect GetStretchWorldPickRect(IView view)
        {
            Rectangle r = GetStretchDeviceRectangle();

            return view.Projection.BoundingRectWorld2d(r.Left, r.Right, r.Bottom, r.Top);
        }

        /// <summary>
        /// Rectangle.Right and Bottom are Left plus Width and Top plus Height, so a negative size
        /// appears as Right below Left. Sorting gives a positive box, and a zero size is widened to
        /// 1. For example, Rectangle(10, 10, -4, 0) becomes Rectangle(6, 10, 4, 1).
        /// </summary>
        private Rectangle NormalizeDeviceRectangle(Rectangle r)
        {
            int left = Math.Min(r.Left, r.Right);
            int right = Math.Max(r.Left, r.Right);
            int top = Math.Min(r.Top, r.Bottom);
            int bottom = Math.Max(r.Top, r.Bottom);

            if (right == left) right = left + 1;
            if (bottom == top) bottom = top + 1;

            return new Rectangle(left, top, Math.Max(1, right - left), Math.Max(1, bottom - top));
        }

        /// <summary>
        /// Rectangle is a value type, so Inflate changes only this local copy. Inflate(px, px)
        /// moves each side out by px, making the box 2px wider and taller. With px 0 this only
        /// normalises.
        /// </summary>
        private Rectangle InflateDeviceRectangle(Rectangle r, int px)
        {
            r = NormalizeDeviceRectangle(r);

            try
            {
                r.Inflate(px, px);
            }
            catch
            {
            }

            return NormalizeDeviceRectangle(r);
        }

        /// <summary>
        /// True when inner lies entirely within outer, with shared edges allowed. Both rectangles
        /// are normalised first.
        /// </summary>
        private bool DeviceRectangleContains(Rectangle outer, Rectangle inner)
        {
            outer = NormalizeDeviceRectangle(outer);
            inner = NormalizeDeviceRectangle(inner);

            return inner.Left >= outer.Left &&
                   inner.Right <= outer.Right &&
                   inner.Top >= outer.Top &&
                   inner.Bottom <= outer.Bottom;
        }

        private bool DeviceRectangleIntersects(Rectangle a, Rectangle b)
        {
            a = NormalizeDeviceRectangle(a);
            b = NormalizeDeviceRectangle(b);

            return a.Left <= b.Right &&
                   a.Right >= b.Left &&
                   a.Top <= b.Bottom &&
                   a.Bottom >= b.Top;
        }

        /// <summary>
        /// Projects the object's raw extent into pixels and grows it by 5 pixels per side (3 plus
        /// 2). A window is grown by only 3, so an object counts as contained only when its own
        /// extent lies at least 2 pixels inside the corners the user dragged.
        /// </summary>
        private bool TryGetObjectDeviceExtent(IView view, IGeoObject go, out Rectangle deviceExtent)
        {
            deviceExtent = new Rectangle(0, 0, 1, 1);

            if (view == null || view.Projection == null || go == null) return false;

            try
            {
                BoundingRect bounds = go.GetExtent(view.Projection, ExtentPrecision.Raw);
                // An empty extent, a missing view or an exception gives false, with a 1 by 1
                // rectangle at the origin left in the out value.
                if (bounds.IsEmpty()) return false;

                Rectangle device = view.Projection.DeviceRect(bounds);
                deviceExtent = InflateDeviceRectangle(device, (int)Math.Ceiling(DeviceTolerance) + 2);

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Whole containment test used to decide whether an object is picked and whether it is
        /// simply translated.
        /// </summary>
        private bool DeviceRectContainsObjectExtent(IView view, IGeoObject go)
        {
            if (!stretchRectValid || view == null || view.Projection == null || go == null) return false;

            Rectangle objectRect;
            if (!TryGetObjectDeviceExtent(view, go, out objectRect)) return false;

            bool result = DeviceRectangleContainsAnyStretchRect(objectRect);

            return result;
        }

        /// <summary>
        /// First asks the object to hit test its actual geometry against each stored window
        /// converted to world coordinates, or against the current window when none is stored. If
        /// that finds nothing or throws, it falls back to an overlap test of the object's grown
        /// pixel extent.
        /// </summary>
        private bool DeviceRectTouchesObjectExtent(IView view, IGeoObject go)
        {
            if (!stretchRectValid || view == null || view.Projection == null || go == null) return false;

            try
            {
                if (HasAnyStretchDeviceRectangle())
                {
                    for (int i = 0; i < stretchDeviceRectangles.Count; ++i)
                    {
                        Rectangle dr = stretchDeviceRectangles[i];
                        BoundingRect worldRect = view.Projection.BoundingRectWorld2d(
                            dr.Left,
                            dr.Right,
                            dr.Bottom,
                            dr.Top);

                        if (go.HitTest(view.Projection, worldRect, false))
                        {
                            return true;
                        }
                    }
                }
                else
                {
                    BoundingRect rect = GetStretchWorldPickRect(view);

                    if (go.HitTest(view.Projection, rect, false))
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }

            // This fallback compares bounding boxes, so an object counts as touching when its box
            // overlaps a window even if none of its geometry lies inside it.
            Rectangle objectRect;
            if (!TryGetObjectDeviceExtent(view, go, out objectRect)) return false;

            bool result = DeviceRectangleIntersectsAnyStretchRect(objectRect);

            return result;
        }

        private bool TryGetDoubleProperty(object instance, string name, out double value)
        {
            value = 0.0;
            if (instance == null || string.IsNullOrEmpty(name)) return false;

            try
            {
                System.Reflection.PropertyInfo pi = instance.GetType().GetProperty(name,
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi == null || !pi.CanRead) return false;

                object v = pi.GetValue(instance, null);
                if (v == null) return false;

                value = Convert.ToDouble(v);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Tries the name pairs in order and uses the first pair whose two properties both read as
        /// numbers. On failure the out values stay 0 and 1.
        /// </summary>
        private bool TryGetCurveParameterRange(ICurve curve, out double startParam, out double endParam)
        {
            startParam = 0.0;
            endParam = 1.0;

            if (curve == null) return false;

            string[][] candidates = new string[][]
            {
                new string[] { "StartParameter", "EndParameter" },
                new string[] { "StartParam", "EndParam" },
                new string[] { "MinParameter", "MaxParameter" },
                new string[] { "MinParam", "MaxParam" },
                new string[] { "ParameterStart", "ParameterEnd" }
            };

            for (int i = 0; i < candidates.Length; ++i)
            {
                double a, b;
                if (TryGetDoubleProperty(curve, candidates[i][0], out a) &&
                    TryGetDoubleProperty(curve, candidates[i][1], out b))
                {
                    startParam = a;
                    endParam = b;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Invokes a one-argument point method and accepts only a GeoPoint result. Exceptions and
        /// any other result type give false.
        /// </summary>
        private bool TryCurvePointAt(System.Reflection.MethodInfo method, ICurve curve, double u, out GeoPoint point)
        {
            point = GeoPoint.Origin;
            try
            {
                object result = method.Invoke(curve, new object[] { u });
                if (result is GeoPoint)
                {
                    point = (GeoPoint)result;
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Tells whether any part of a curve lies in the window. The endpoints are tested first.
        /// Then, for each method with a candidate name that takes one double and returns GeoPoint,
        /// 95 interior points are sampled. The extent touch test is the last resort.
        /// </summary>
        private bool CurveHasPointInStretchRect(IView view, ICurve curve)
        {
            if (view == null || curve == null || !stretchRectValid) return false;

            try
            {
                if (DevicePointInsideStretchRect(view, curve.StartPoint)) return true;
                if (DevicePointInsideStretchRect(view, curve.EndPoint)) return true;
            }
            catch
            {
            }

            System.Reflection.MethodInfo[] methods = null;
            try
            {
                methods = curve.GetType().GetMethods(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);
            }
            catch
            {
                methods = new System.Reflection.MethodInfo[0];
            }

            string[] candidateNames = new string[]
            {
                "PointAt",
                "PointAtParam",
                "PointAtParameter",
                "GetPointAt",
                "Point"
            };

            double p0, p1;
            bool hasParamRange = TryGetCurveParameterRange(curve, out p0, out p1);

            for (int n = 0; n < candidateNames.Length; ++n)
            {
                for (int m = 0; m < methods.Length; ++m)
                {
                    System.Reflection.MethodInfo method = methods[m];
                    if (method == null) continue;
                    if (method.Name != candidateNames[n]) continue;

                    System.Reflection.ParameterInfo[] par = method.GetParameters();
                    if (par.Length != 1) continue;
                    if (par[0].ParameterType != typeof(double)) continue;
                    if (method.ReturnType != typeof(GeoPoint)) continue;

                    // Samples u = 1/96 to 95/96 as given, which suits curves whose point method
                    // takes a normalised parameter. The endpoints are skipped because they were
                    // tested above.
                    for (int i = 1; i < 96; ++i)
                    {
                        double u = i / 96.0;
                        GeoPoint pt;
                        if (TryCurvePointAt(method, curve, u, out pt))
                        {
                            if (DevicePointInsideStretchRect(view, pt))
                            {
                                return true;
                            }
                        }
                    }

                    // Maps the same fractions into the curve's own parameter range when one was
                    // found and is not degenerate. For example, with a range of 0 to 2π, i = 48
                    // gives π.
                    if (hasParamRange && Math.Abs(p1 - p0) > Precision.eps)
                    {
                        for (int i = 1; i < 96; ++i)
                        {
                            double u = i / 96.0;
                            double param = p0 + (p1 - p0) * u;
                            GeoPoint pt;
                            if (TryCurvePointAt(method, curve, param, out pt))
                            {
                                if (DevicePointInsideStretchRect(view, pt))
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }
            }

            try
            {
                IGeoObject go = curve as IGeoObject;
                if (go != null && DeviceRectTouchesObjectExtent(view, go))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Sets an endpoint without the ICurve setter. It tries a writable GeoPoint property named
        /// StartPoint or EndPoint, then the first method with a candidate name that takes a single
        /// GeoPoint. Used only after the direct setter has thrown.
        /// </summary>
        private bool TrySetCurveEndpointByReflection(ICurve curve, bool start, GeoPoint newPoint)
        {
            if (curve == null) return false;

            string propertyName = start ? "StartPoint" : "EndPoint";
            string[] methodCandidates = start
                ? new string[] { "SetStartPoint", "SetStart", "SetBeginPoint", "SetFirstPoint" }
                : new string[] { "SetEndPoint", "SetEnd", "SetLastPoint" };

            Type t = curve.GetType();

            try
            {
                System.Reflection.PropertyInfo pi = t.GetProperty(propertyName,
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi != null && pi.CanWrite && pi.PropertyType == typeof(GeoPoint))
                {
                    pi.SetValue(curve, newPoint, null);
                    return true;
                }
            }
            catch
            {
            }

            for (int n = 0; n < methodCandidates.Length; ++n)
            {
                try
                {
                    System.Reflection.MethodInfo[] methods = t.GetMethods(
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    for (int m = 0; m < methods.Length; ++m)
                    {
                        System.Reflection.MethodInfo mi = methods[m];
                        if (mi == null) continue;
                        if (mi.Name != methodCandidates[n]) continue;

                        System.Reflection.ParameterInfo[] par = mi.GetParameters();
                        if (par.Length != 1) continue;
                        if (par[0].ParameterType != typeof(GeoPoint)) continue;

                        mi.Invoke(curve, new object[] { newPoint });
                        return true;
                    }
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Moves only the endpoints that count as inside. For example, with vector (5, 0, 0), start
        /// inside and end outside, (0, 0)-(10, 0) becomes (5, 0)-(10, 0). With both inside the line
        /// is translated.
        /// </summary>
        private bool StretchLine(Line line, GeoVector moveVector)
        {
            if (line == null) return false;

            GeoPoint oldStart = line.StartPoint;
            GeoPoint oldEnd = line.EndPoint;

            bool startInside = DevicePointInsideStretchRect(activeView, oldStart);
            bool endInside = DevicePointInsideStretchRect(activeView, oldEnd);

            if (!startInside && !endInside) return false;

            GeoPoint p1 = oldStart;
            GeoPoint p2 = oldEnd;

            if (startInside) p1 = p1 + moveVector;
            if (endInside) p2 = p2 + moveVector;

            line.SetTwoPoints(p1, p2);
            return true;
        }

        /// <summary>
        /// Stretches any curve by its two endpoints. When both are inside and the curve is a geo
        /// object it is translated whole, which keeps its shape. Otherwise each inside endpoint is
        /// set, and how the curve reshapes is up to that curve's setters.
        /// </summary>
        private bool StretchCurveEndpoints(ICurve curve, GeoVector moveVector)
        {
            if (curve == null) return false;

            GeoPoint oldStart;
            GeoPoint oldEnd;

            try
            {
                oldStart = curve.StartPoint;
                oldEnd = curve.EndPoint;
            }
            catch
            {
                return false;
            }

            bool startInside = DevicePointInsideStretchRect(activeView, oldStart);
            bool endInside = DevicePointInsideStretchRect(activeView, oldEnd);

            if (!startInside && !endInside) return false;

            if (startInside && endInside)
            {
                IGeoObject whole = curve as IGeoObject;
                if (whole != null)
                {
                    whole.Modify(ModOp.Translate(moveVector));
                    return true;
                }
            }

            bool changed = false;

            if (startInside)
            {
                GeoPoint p = oldStart + moveVector;

                try
                {
                    // The ICurve setter is tried first. If it throws, the reflection setters get a
                    // chance for the same point.
                    curve.StartPoint = p;
                    changed = true;
                }
                catch
                {
                    if (TrySetCurveEndpointByReflection(curve, true, p))
                    {
                        changed = true;
                    }
                }
            }

            if (endInside)
            {
                GeoPoint p = oldEnd + moveVector;

                try
                {
                    curve.EndPoint = p;
                    changed = true;
                }
                catch
                {
                    if (TrySetCurveEndpointByReflection(curve, false, p))
                    {
                        changed = true;
                    }
                }
            }

            return changed;
        }

        /// <summary>
        /// Judges each path vertex on its own. All inside means the path is translated. Otherwise
        /// each inside vertex is moved, and the inside flags come from the vertex positions read
        /// before any change.
        /// </summary>
        private bool StretchPath(Path path, GeoVector moveVector)
        {
            if (path == null || path.CurveCount == 0) return false;

            GeoPoint[] vertices;
            try
            {
                vertices = path.Vertices;
            }
            catch
            {
                vertices = null;
            }

            if (vertices == null || vertices.Length == 0) return false;

            bool[] inside = new bool[vertices.Length];
            int insideCount = 0;
            for (int i = 0; i < vertices.Length; ++i)
            {
                inside[i] = DevicePointInsideStretchRect(activeView, vertices[i]);
                if (inside[i]) insideCount++;
            }

            // No vertex inside: the path is left alone and reported as unchanged, so StretchObject
            // does not fall through to another handler.
            if (insideCount == 0) return false;

            if (insideCount == vertices.Length)
            {
                path.Modify(ModOp.Translate(moveVector));
                return true;
            }

            bool changed = false;

            for (int i = 0; i < vertices.Length; ++i)
            {
                if (!inside[i]) continue;

                GeoPoint newPoint = vertices[i] + moveVector;
                try
                {
                    // keepAngle is the first attempt. A vertex whose move succeeds skips the
                    // fallback below.
                    path.SetPoint(i, newPoint, Path.ModificationMode.keepAngle);
                    changed = true;
                    continue;
                }
                catch
                {
                }

                // Fallback using the previous and next curve indices. On an open path vertex 0
                // uses (-1, 0) and the last vertex uses (CurveCount-1, -1). Inner vertices use
                // (i-1, i), wrapping around on a closed path. For example, an open path of 3
                // curves has 4 vertices: vertex 3 gives (2, -1) and vertex 2 gives (1, 2).
                try
                {
                    if (i == vertices.Length - 1 && !path.IsClosed)
                    {
                        path.SetPoint(path.CurveCount - 1, -1, newPoint);
                    }
                    else if (i == 0 && !path.IsClosed)
                    {
                        path.SetPoint(-1, 0, newPoint);
                    }
                    else
                    {
                        int prevCurveIndex = i - 1;
                        if (prevCurveIndex < 0) prevCurveIndex = path.CurveCount - 1;

                        int nextCurveIndex = i;
                        if (nextCurveIndex >= path.CurveCount) nextCurveIndex = 0;

                        path.SetPoint(prevCurveIndex, nextCurveIndex, newPoint);
                    }

                    changed = true;
                }
                catch
                {
                }
            }

            return changed;
        }

        /// <summary>
        /// Decides by type name alone: any name containing Polyline, in any letter case, counts.
        /// </summary>
        private bool IsPolylineObject(IGeoObject go)
        {
            if (go == null) return false;

            string name = go.GetType().Name;
            return name == "Polyline" ||
                   name.EndsWith(".Polyline") ||
                   name.IndexOf("Polyline", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Turns a point-like value into a world point. A GeoPoint passes through as it is. A
        /// GeoPoint2D is lifted through the active view's drawing plane, which requires an active
        /// view. Anything else gives false.
        /// </summary>
        private bool TryPointObjectToWorld(object pointObject, out GeoPoint worldPoint)
        {
            worldPoint = GeoPoint.Origin;

            if (pointObject is GeoPoint)
            {
                worldPoint = (GeoPoint)pointObject;
                return true;
            }

            if (pointObject is GeoPoint2D)
            {
                GeoPoint2D p2 = (GeoPoint2D)pointObject;
                try
                {
                    if (activeView != null && activeView.Projection != null)
                    {
                        worldPoint = activeView.Projection.DrawingPlane.ToGlobal(p2);
                        return true;
                    }
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Returns a moved point of the same kind as the one given. A 2D point is lifted to world
        /// coordinates, moved, and projected back onto the active drawing plane. Anything else, or
        /// a 2D point without an active view, comes back unchanged.
        /// </summary>
        private object MovePointObjectLike(object pointObject, GeoVector moveVector)
        {
            if (pointObject is GeoPoint)
            {
                GeoPoint p = (GeoPoint)pointObject;
                return p + moveVector;
            }

            if (pointObject is GeoPoint2D)
            {
                GeoPoint2D p2 = (GeoPoint2D)pointObject;
                try
                {
                    if (activeView != null && activeView.Projection != null)
                    {
                        GeoPoint world = activeView.Projection.DrawingPlane.ToGlobal(p2);
                        GeoPoint moved = world + moveVector;
                        return activeView.Projection.DrawingPlane.Project(moved);
                    }
                }
                catch
                {
                }
            }

            return pointObject;
        }

        /// <summary>
        /// Edits polyline points in place. The method looks for the first candidate property that
        /// yields a non-empty array or list containing inside points. All points inside means the
        /// object is translated. Otherwise only the inside points are moved, and the search
        /// continues with the next name if a property has no inside points or cannot be written.
        /// </summary>
        private bool StretchPolylineArrayProperty(IGeoObject go, GeoVector moveVector)
        {
            Type t = go.GetType();

            string[] names = new string[]
            {
                "Vertices",
                "Vertexes",
                "Points",
                "Point",
                "GeoPoints",
                "GeoPoints2D",
                "PolylinePoints"
            };

            for (int n = 0; n < names.Length; ++n)
            {
                System.Reflection.PropertyInfo pi = t.GetProperty(names[n],
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi == null || !pi.CanRead) continue;

                object value = null;
                try
                {
                    value = pi.GetValue(go, null);
                }
                catch
                {
                    continue;
                }

                Array arr = value as Array;
                if (arr != null && arr.Length > 0)
                {
                    bool[] inside = new bool[arr.Length];
                    int insideCount = 0;

                    for (int i = 0; i < arr.Length; ++i)
                    {
                        object pointObject = arr.GetValue(i);
                        GeoPoint wp;
                        if (TryPointObjectToWorld(pointObject, out wp))
                        {
                            inside[i] = DevicePointInsideStretchRect(activeView, wp);
                            if (inside[i]) insideCount++;
                        }
                    }

                    if (insideCount == 0) continue;

                    // Entries that are not points count as outside, so an object is translated
                    // whole only when every entry is a point inside the window.
                    if (insideCount == arr.Length)
                    {
                        go.Modify(ModOp.Translate(moveVector));
                        return true;
                    }

                    // The array is cloned so the moved points can be written back through a
                    // setter, which an object may need to notice the change.
                    Array newArr = (Array)arr.Clone();

                    for (int i = 0; i < newArr.Length; ++i)
                    {
                        if (!inside[i]) continue;

                        object oldPoint = newArr.GetValue(i);
                        object newPoint = MovePointObjectLike(oldPoint, moveVector);
                        newArr.SetValue(newPoint, i);
                    }

                    if (pi.CanWrite)
                    {
                        try
                        {
                            pi.SetValue(go, newArr, null);
                            return true;
                        }
                        catch
                        {
                        }
                    }

                    // When the property has no working setter, a Set method named after the
                    // property, or one of the common names, is tried with the property's exact
                    // type.
                    string[] setNames = new string[]
                    {
                        "Set" + names[n],
                        "SetVertices",
                        "SetVertexes",
                        "SetPoints",
                        "SetGeoPoints",
                        "SetGeoPoints2D"
                    };

                    for (int sn = 0; sn < setNames.Length; ++sn)
                    {
                        System.Reflection.MethodInfo mi = t.GetMethod(setNames[sn],
                            System.Reflection.BindingFlags.Instance |
                            System.Reflection.BindingFlags.Public |
                            System.Reflection.BindingFlags.NonPublic,
                            null,
                            new Type[] { pi.PropertyType },
                            null);

                        if (mi != null)
                        {
                            try
                            {
                                mi.Invoke(go, new object[] { newArr });
                                return true;
                            }
                            catch
                            {
                                continue;
                            }
                        }
                    }
                }

                // An Array is also an IList. An array that could not be written back therefore
                // reaches this branch and is modified in place.
                System.Collections.IList list = value as System.Collections.IList;
                if (list != null && list.Count > 0)
                {
                    bool[] inside = new bool[list.Count];
                    int insideCount = 0;

                    for (int i = 0; i < list.Count; ++i)
                    {
                        object pointObject = list[i];
                        GeoPoint wp;
                        if (TryPointObjectToWorld(pointObject, out wp))
                        {
                            inside[i] = DevicePointInsideStretchRect(activeView, wp);
                            if (inside[i]) insideCount++;
                        }
                    }

                    if (insideCount == 0) continue;

                    if (insideCount == list.Count)
                    {
                        go.Modify(ModOp.Translate(moveVector));
                        return true;
                    }

                    try
                    {
                        for (int i = 0; i < list.Count; ++i)
                        {
                            if (!inside[i]) continue;
                            list[i] = MovePointObjectLike(list[i], moveVector);
                        }

                        return true;
                    }
                    catch
                    {
                        continue;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the first readable int property among the names, or -1 when none can be read.
        /// Callers treat 0 or less as no count.
        /// </summary>
        private int GetIntPropertyByNames(Type t, object instance, params string[] names)
        {
            for (int i = 0; i < names.Length; ++i)
            {
                System.Reflection.PropertyInfo pi = t.GetProperty(names[i],
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi == null || pi.PropertyType != typeof(int) || !pi.CanRead) continue;

                try
                {
                    return (int)pi.GetValue(instance, null);
                }
                catch
                {
                }
            }

            return -1;
        }

        /// <summary>
        /// Reads point index through the first candidate method that takes one int and returns a
        /// non-null value, then through an int indexer named Item.
        /// </summary>
        private bool TryGetPolylinePointByMethod(Type t, IGeoObject go, int index, out object pointObject)
        {
            pointObject = null;

            string[] candidates = new string[]
            {
                "GetPoint",
                "GetVertex",
                "GetPointAt",
                "GetVertexAt",
                "PointAt",
                "VertexAt"
            };

            for (int n = 0; n < candidates.Length; ++n)
            {
                System.Reflection.MethodInfo mi = t.GetMethod(candidates[n],
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    new Type[] { typeof(int) },
                    null);

                if (mi == null) continue;
                if (mi.ReturnType == typeof(void)) continue;

                try
                {
                    pointObject = mi.Invoke(go, new object[] { index });
                    if (pointObject != null) return true;
                }
                catch
                {
                }
            }

            System.Reflection.PropertyInfo item = t.GetProperty("Item",
                System.Reflection.BindingFlags.Instance |
                System.Reflection.BindingFlags.Public |
                System.Reflection.BindingFlags.NonPublic,
                null,
                null,
                new Type[] { typeof(int) },
                null);

            if (item != null && item.CanRead)
            {
                try
                {
                    pointObject = item.GetValue(go, new object[] { index });
                    if (pointObject != null) return true;
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Writes the moved point through the first candidate method with an (int, point) signature
        /// whose second parameter accepts the moved value, then through a writable Item indexer.
        /// The new value keeps the old point's kind (GeoPoint or GeoPoint2D).
        /// </summary>
        private bool TrySetPolylinePointByMethod(Type t, IGeoObject go, int index, object oldPointObject, GeoVector moveVector)
        {
            object newPointObject = MovePointObjectLike(oldPointObject, moveVector);

            string[] candidates = new string[]
            {
                "SetPoint",
                "SetVertex",
                "SetPointAt",
                "SetVertexAt"
            };

            for (int n = 0; n < candidates.Length; ++n)
            {
                System.Reflection.MethodInfo[] methods = t.GetMethods(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                for (int m = 0; m < methods.Length; ++m)
                {
                    System.Reflection.MethodInfo mi = methods[m];
                    if (mi.Name != candidates[n]) continue;

                    System.Reflection.ParameterInfo[] pars = mi.GetParameters();
                    if (pars.Length != 2) continue;
                    if (pars[0].ParameterType != typeof(int)) continue;

                    object val = null;

                    if (newPointObject != null && pars[1].ParameterType.IsInstanceOfType(newPointObject))
                    {
                        val = newPointObject;
                    }
                    else if (newPointObject is GeoPoint && pars[1].ParameterType == typeof(GeoPoint))
                    {
                        val = (GeoPoint)newPointObject;
                    }
                    else if (newPointObject is GeoPoint2D && pars[1].ParameterType == typeof(GeoPoint2D))
                    {
                        val = (GeoPoint2D)newPointObject;
                    }
                    else
                    {
                        continue;
                    }

                    try
                    {
                        mi.Invoke(go, new object[] { index, val });
                        return true;
                    }
                    catch
                    {
                    }
                }
            }

            System.Reflection.PropertyInfo item = t.GetProperty("Item",
                System.Reflection.BindingFlags.Instance |
                System.Reflection.BindingFlags.Public |
                System.Reflection.BindingFlags.NonPublic,
                null,
                null,
                new Type[] { typeof(int) },
                null);

            if (item != null && item.CanWrite)
            {
                try
                {
                    item.SetValue(go, newPointObject, new object[] { index });
                    return true;
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Builds a replacement Path of Line segments from the polyline's points instead of editing
        /// the polyline. The inside points are moved and consecutive points joined. The caller
        /// swaps the replacement in for the original, which avoids relying on point setters the
        /// polyline may lack.
        /// </summary>
        private bool TryCreateStretchedPolylineReplacement(IGeoObject original, GeoVector moveVector, out IGeoObject replacement)
        {
            replacement = null;

            if (!IsPolylineObject(original)) return false;
            if (activeView == null || activeView.Projection == null) return false;

            Type t = original.GetType();

            string[] names = new string[]
            {
                "Vertices",
                "Vertexes",
                "Points",
                "Point",
                "GeoPoints",
                "GeoPoints2D",
                "PolylinePoints"
            };

            for (int n = 0; n < names.Length; ++n)
            {
                System.Reflection.PropertyInfo pi = t.GetProperty(names[n],
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi == null || !pi.CanRead) continue;

                object value = null;
                try
                {
                    value = pi.GetValue(original, null);
                }
                catch
                {
                    continue;
                }

                object[] pointObjects = null;

                Array arr = value as Array;
                if (arr != null && arr.Length > 0)
                {
                    pointObjects = new object[arr.Length];
                    for (int i = 0; i < arr.Length; ++i)
                    {
                        pointObjects[i] = arr.GetValue(i);
                    }
                }
                else
                {
                    System.Collections.IList list = value as System.Collections.IList;
                    if (list != null && list.Count > 0)
                    {
                        pointObjects = new object[list.Count];
                        for (int i = 0; i < list.Count; ++i)
                        {
                            pointObjects[i] = list[i];
                        }
                    }
                }

                // Needs at least two entries. A property with fewer is skipped in favour of the
                // next candidate name.
                if (pointObjects == null || pointObjects.Length < 2) continue;

                GeoPoint[] worldPoints = new GeoPoint[pointObjects.Length];
                bool[] insideWorld = new bool[pointObjects.Length];
                int convertedCount = 0;
                int insideCount = 0;

                for (int i = 0; i < pointObjects.Length; ++i)
                {
                    GeoPoint wp;
                    if (TryPointObjectToWorld(pointObjects[i], out wp))
                    {
                        worldPoints[i] = wp;
                        convertedCount++;
                        insideWorld[i] = DevicePointInsideStretchRect(activeView, wp);
                        if (insideWorld[i]) insideCount++;
                    }
                }

                // At least two entries must convert to world points, and one of them must be
                // inside, or this property is skipped.
                if (convertedCount < 2) continue;
                if (insideCount == 0) continue;

                // All convertible points inside: the result is a translated clone with the
                // original's attributes instead of a rebuilt path.
                if (insideCount == convertedCount)
                {
                    IGeoObject whole = original.Clone();
                    whole.CopyAttributes(original);
                    whole.Modify(ModOp.Translate(moveVector));
                    replacement = whole;
                    return true;
                }

                for (int i = 0; i < worldPoints.Length; ++i)
                {
                    if (insideWorld[i])
                    {
                        worldPoints[i] = worldPoints[i] + moveVector;
                    }
                }

                // The polyline counts as closed when a bool IsClosed or Closed property says so,
                // or when the moved first and last points coincide within Precision.eps.
                bool closed = false;

                try
                {
                    System.Reflection.PropertyInfo closedProp =
                        t.GetProperty("IsClosed",
                            System.Reflection.BindingFlags.Instance |
                            System.Reflection.BindingFlags.Public |
                            System.Reflection.BindingFlags.NonPublic) ??
                        t.GetProperty("Closed",
                            System.Reflection.BindingFlags.Instance |
                            System.Reflection.BindingFlags.Public |
                            System.Reflection.BindingFlags.NonPublic);

                    if (closedProp != null && closedProp.PropertyType == typeof(bool))
                    {
                        closed = (bool)closedProp.GetValue(original, null);
                    }
                }
                catch
                {
                }

                try
                {
                    if ((worldPoints[0] | worldPoints[worldPoints.Length - 1]) < Precision.eps)
                    {
                        closed = true;
                    }
                }
                catch
                {
                }

                int usableCount = worldPoints.Length;
                // A closing point that repeats the first point is dropped before building the
                // segments, so the closing segment below is not doubled. For example, 5 points
                // with the last equal to the first give 4 usable points, 3 segments and 1 closing
                // segment.
                if (closed && usableCount > 2)
                {
                    try
                    {
                        if ((worldPoints[0] | worldPoints[usableCount - 1]) < Precision.eps)
                        {
                            usableCount--;
                        }
                    }
                    catch
                    {
                    }
                }

                if (usableCount < 2) continue;

                Path replacementPath = Path.Construct();
                // The path and every segment get the original's attributes, so the replacement
                // keeps its color and layer.
                CopyAttributesDeep(replacementPath, original);

                for (int i = 0; i < usableCount - 1; ++i)
                {
                    Line seg = Line.Construct();
                    seg.CopyAttributes(original);
                    seg.SetTwoPoints(worldPoints[i], worldPoints[i + 1]);
                    replacementPath.Add(seg);
                }

                if (closed && usableCount > 2)
                {
                    Line closing = Line.Construct();
                    closing.CopyAttributes(original);
                    closing.SetTwoPoints(worldPoints[usableCount - 1], worldPoints[0]);
                    replacementPath.Add(closing);
                }

                replacement = replacementPath;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Tries the point property route first, then indexed access: a count from a candidate
        /// property or GetPointCount, each point read by index, and each inside point written back
        /// by index. Any point that cannot be read aborts the whole attempt.
        /// </summary>
        private bool StretchPolylineByReflection(IGeoObject go, GeoVector moveVector)
        {
            if (!IsPolylineObject(go)) return false;

            if (StretchPolylineArrayProperty(go, moveVector)) return true;

            try
            {
            Type t = go.GetType();

            int count = GetIntPropertyByNames(t, go,
                "Count",
                "PointCount",
                "VertexCount",
                "VerticesCount",
                "NumberOfPoints",
                "NumberOfVertices",
                "NVertices");

            if (count <= 0)
            {
                System.Reflection.MethodInfo mi = t.GetMethod("GetPointCount",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    Type.EmptyTypes,
                    null);

                if (mi != null && mi.ReturnType == typeof(int))
                {
                    try
                    {
                        count = (int)mi.Invoke(go, null);
                    }
                    catch
                    {
                        count = -1;
                    }
                }
            }

            if (count <= 0) return false;

            object[] oldPoints = new object[count];
            bool[] inside = new bool[count];
            int insideCount = 0;

            for (int i = 0; i < count; ++i)
            {
                object pointObject;
                if (!TryGetPolylinePointByMethod(t, go, i, out pointObject))
                {
                    return false;
                }

                oldPoints[i] = pointObject;

                GeoPoint wp;
                if (TryPointObjectToWorld(pointObject, out wp))
                {
                    inside[i] = DevicePointInsideStretchRect(activeView, wp);
                    if (inside[i]) insideCount++;
                }
            }

            if (insideCount == 0) return false;

            // All points inside: the polyline is translated whole instead of being edited point by
            // point.
            if (insideCount == count)
            {
                go.Modify(ModOp.Translate(moveVector));
                return true;
            }

            int changed = 0;

            for (int i = 0; i < count; ++i)
            {
                if (!inside[i]) continue;

                if (TrySetPolylinePointByMethod(t, go, i, oldPoints[i], moveVector))
                {
                    changed++;
                }
            }

            if (changed > 0)
            {
                return true;
            }
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Sends every child through StretchObject and reports a change when at least one child
        /// changed. A child that throws is skipped without stopping the others.
        /// </summary>
        private bool StretchBlock(Block block, GeoVector moveVector)
        {
            if (block == null || block.Count == 0) return false;

            int changed = 0;

            for (int i = 0; i < block.Count; ++i)
            {
                try
                {
                    IGeoObject sub = block.Item(i);
                    if (sub != null && StretchObject(sub, moveVector))
                    {
                        changed++;
                    }
                }
                catch
                {
                }
            }

            if (changed > 0) return true;

            return false;
        }

        /// <summary>
        /// Treats a hatch border as a polygon made of its segment start points in the hatch plane.
        /// Each start point inside the window is moved in world space and projected back. Then
        /// every cloned segment is reset to run from its start to the next segment's start, with
        /// the last one closing onto the first.
        /// </summary>
        private bool TryStretchHatchBorder(Hatch hatch, Shapes.Border source, GeoVector moveVector, out Shapes.Border stretched)
        {
            stretched = source?.Clone();
            if (hatch == null || source == null || activeView == null) return false;

            Curve2D.ICurve2D[] originalCurves = source.GetClonedSegments();
            if (originalCurves == null || originalCurves.Length == 0) return false;
            // A border made of one closed curve, such as a circle, has no corners to move and is
            // left as a clone.
            if (originalCurves.Length == 1 && originalCurves[0].IsClosed) return false;

            GeoPoint2D[] movedPoints = new GeoPoint2D[originalCurves.Length];
            bool changed = false;

            for (int i = 0; i < originalCurves.Length; ++i)
            {
                GeoPoint2D oldPoint2D = source.Segments[i].StartPoint;
                GeoPoint oldPoint = hatch.Plane.ToGlobal(oldPoint2D);

                if (DevicePointInsideStretchRect(activeView, oldPoint))
                {
                    movedPoints[i] = hatch.Plane.Project(oldPoint + moveVector);
                    changed = true;
                }
                else
                {
                    movedPoints[i] = oldPoint2D;
                }
            }

            if (!changed) return false;

            try
            {
                for (int i = 0; i < originalCurves.Length; ++i)
                {
                    // Wrapping with the modulo closes the polygon. For example, with 4 segments,
                    // segment 3 ends at movedPoints[0].
                    int nextIndex = (i + 1) % originalCurves.Length;
                    originalCurves[i].StartPoint = movedPoints[i];
                    originalCurves[i].EndPoint = movedPoints[nextIndex];
                }

                // Succeeds only when the rebuilt border is closed and not empty. On failure the
                // out value holds a clone of the source, so the caller can still use it unchanged.
                stretched = new Shapes.Border(originalCurves, true, true);
                return stretched.IsClosed && !stretched.IsEmpty;
            }
            catch
            {
                stretched = source.Clone();
                return false;
            }
        }

        /// <summary>
        /// Stretches every outline and hole of the hatch. Borders that do not change come back as
        /// clones, so the new shapes can replace the old ones wholesale.
        /// </summary>
        private bool StretchHatch(Hatch hatch, GeoVector moveVector)
        {
            if (hatch?.CompoundShape == null) return false;

            Shapes.SimpleShape[] oldShapes = hatch.CompoundShape.SimpleShapes;
            if (oldShapes == null || oldShapes.Length == 0) return false;

            Shapes.SimpleShape[] newShapes = new Shapes.SimpleShape[oldShapes.Length];
            bool changed = false;

            try
            {
                for (int i = 0; i < oldShapes.Length; ++i)
                {
                    Shapes.SimpleShape oldShape = oldShapes[i];

                    Shapes.Border outline;
                    bool outlineChanged = TryStretchHatchBorder(hatch, oldShape.Outline, moveVector, out outline);
                    changed = changed || outlineChanged;

                    Shapes.Border[] holes = new Shapes.Border[oldShape.NumHoles];
                    for (int h = 0; h < oldShape.NumHoles; ++h)
                    {
                        bool holeChanged = TryStretchHatchBorder(hatch, oldShape.Hole(h), moveVector, out holes[h]);
                        changed = changed || holeChanged;
                    }

                    newShapes[i] = new Shapes.SimpleShape(outline, holes);
                    // One shape failing its topology check aborts the hatch. Only new shapes have
                    // been built at this point, so the hatch keeps its old shape.
                    if (!newShapes[i].CheckTopology()) return false;
                }
            }
            catch
            {
                return false;
            }

            if (!changed) return false;

            // Only a complete, valid set of shapes is assigned, and Recalc is called on the hatch
            // afterwards.
            hatch.CompoundShape = new Shapes.CompoundShape(newShapes);
            hatch.Recalc();
            return true;
        }

        /// <summary>
        /// Treats an object as a container when it has an int Count and either an Item(int) method
        /// or an Item indexer returning IGeoObject. Each child that is a geo object is stretched
        /// through StretchObject.
        /// </summary>
        private bool StretchCompositeByReflection(IGeoObject go, GeoVector moveVector)
        {
            if (go == null) return false;
            // Lines, paths and curves are excluded so that they reach their own handlers in
            // StretchObject, even if they expose Count and Item.
            if (go is Line || go is Path || go is ICurve) return false;

            try
            {
                Type t = go.GetType();

                System.Reflection.PropertyInfo countProp = t.GetProperty("Count",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (countProp == null || countProp.PropertyType != typeof(int)) return false;

                System.Reflection.MethodInfo itemMethod = t.GetMethod("Item",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    new Type[] { typeof(int) },
                    null);

                System.Reflection.PropertyInfo itemProp = null;
                if (itemMethod == null)
                {
                    itemProp = t.GetProperty("Item",
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic,
                        null,
                        typeof(IGeoObject),
                        new Type[] { typeof(int) },
                        null);
                }

                if (itemMethod == null && itemProp == null) return false;

                int count = (int)countProp.GetValue(go, null);
                int changed = 0;

                for (int i = 0; i < count; ++i)
                {
                    object componentObject = null;

                    if (itemMethod != null)
                    {
                        componentObject = itemMethod.Invoke(go, new object[] { i });
                    }
                    else if (itemProp != null)
                    {
                        componentObject = itemProp.GetValue(go, new object[] { i });
                    }

                    IGeoObject componentGo = componentObject as IGeoObject;
                    if (componentGo != null)
                    {
                        if (StretchObject(componentGo, moveVector)) changed++;
                    }
                }

                if (changed > 0) return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// True for a curve whose type name contains Ellipse or Oval, whose endpoints are more than
        /// 100 times eps apart, and which IsEllipseObjectNearlyCircular accepts. Such a curve is
        /// then handled like an arc, by its endpoints.
        /// </summary>
        private bool IsEllipseLikeCurveWithDistinctEndpoints(IGeoObject go)
        {
            if (go == null) return false;

            string name = go.GetType().Name ?? string.Empty;
            string fullName = go.GetType().FullName ?? name;

            bool ellipseLike =
                name.IndexOf("Ellipse", StringComparison.OrdinalIgnoreCase) >= 0 ||
                fullName.IndexOf("Ellipse", StringComparison.OrdinalIgnoreCase) >= 0 ||
                name.IndexOf("Oval", StringComparison.OrdinalIgnoreCase) >= 0 ||
                fullName.IndexOf("Oval", StringComparison.OrdinalIgnoreCase) >= 0;

            if (!ellipseLike) return false;

            ICurve curve = go as ICurve;
            if (curve == null) return false;

            try
            {
                double dist = curve.StartPoint | curve.EndPoint;
                bool twoEndpoints = dist > Precision.eps * 100.0;
                if (!twoEndpoints) return false;

                bool looksCircular = IsEllipseObjectNearlyCircular(go);
                return looksCircular;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Compares the two radii, taken from the first source that yields both values: named
        /// radius properties or fields, then the lengths of named axis vectors, then named axis
        /// lengths or Width and Height. With none of these the answer is false.
        /// </summary>
        private bool IsEllipseObjectNearlyCircular(IGeoObject go)
        {
            if (go == null) return false;

            Type t = go.GetType();

            double major, minor;
            if (TryGetDoubleMember(t, go, out major,
                    "MajorRadius", "MainRadius", "Radius1", "RadiusX", "XRadius", "A", "SemiMajorAxis", "SemiMajor") &&
                TryGetDoubleMember(t, go, out minor,
                    "MinorRadius", "SecondaryRadius", "Radius2", "RadiusY", "YRadius", "B", "SemiMinorAxis", "SemiMinor"))
            {
                return NearlyEqualLength(major, minor);
            }

            GeoVector v1, v2;
            if (TryGetGeoVectorMember(t, go, out v1,
                    "MajorAxis", "MainAxis", "XAxis", "XDirection", "DirectionX", "Axis1") &&
                TryGetGeoVectorMember(t, go, out v2,
                    "MinorAxis", "SecondaryAxis", "YAxis", "YDirection", "DirectionY", "Axis2"))
            {
                double l1 = VectorLength(v1);
                double l2 = VectorLength(v2);
                return NearlyEqualLength(l1, l2);
            }

            if (TryGetDoubleMember(t, go, out major,
                    "MajorAxisLength", "MainAxisLength", "XAxisLength", "Axis1Length", "Width") &&
                TryGetDoubleMember(t, go, out minor,
                    "MinorAxisLength", "SecondaryAxisLength", "YAxisLength", "Axis2Length", "Height"))
            {
                return NearlyEqualLength(major, minor);
            }

            return false;
        }

        /// <summary>
        /// For each name, tries a readable property and then a field, of any visibility. The first
        /// value that converts to a finite double is returned. NaN or infinite values move on to
        /// the next source.
        /// </summary>
        private bool TryGetDoubleMember(Type t, object instance, out double value, params string[] names)
        {
            value = 0.0;
            if (t == null || instance == null) return false;

            for (int i = 0; i < names.Length; ++i)
            {
                try
                {
                    System.Reflection.PropertyInfo pi = t.GetProperty(names[i],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    if (pi != null && pi.CanRead)
                    {
                        object v = pi.GetValue(instance, null);
                        if (v != null)
                        {
                            value = Convert.ToDouble(v);
                            if (!double.IsNaN(value) && !double.IsInfinity(value)) return true;
                        }
                    }
                }
                catch
                {
                }

                try
                {
                    System.Reflection.FieldInfo fi = t.GetField(names[i],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    if (fi != null)
                    {
                        object v = fi.GetValue(instance);
                        if (v != null)
                        {
                            value = Convert.ToDouble(v);
                            if (!double.IsNaN(value) && !double.IsInfinity(value)) return true;
                        }
                    }
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Like TryGetDoubleMember, but the member must be typed exactly as GeoVector.
        /// </summary>
        private bool TryGetGeoVectorMember(Type t, object instance, out GeoVector value, params string[] names)
        {
            value = GeoVector.NullVector;
            if (t == null || instance == null) return false;

            for (int i = 0; i < names.Length; ++i)
            {
                try
                {
                    System.Reflection.PropertyInfo pi = t.GetProperty(names[i],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    if (pi != null && pi.CanRead && pi.PropertyType == typeof(GeoVector))
                    {
                        value = (GeoVector)pi.GetValue(instance, null);
                        return true;
                    }
                }
                catch
                {
                }

                try
                {
                    System.Reflection.FieldInfo fi = t.GetField(names[i],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    if (fi != null && fi.FieldType == typeof(GeoVector))
                    {
                        value = (GeoVector)fi.GetValue(instance);
                        return true;
                    }
                }
                catch
                {
                }
            }

            return false;
        }

        private double VectorLength(GeoVector v)
        {
            try
            {
                // Plain Euclidean length of the components. For example, (3, 4, 0) gives 5.
                return Math.Sqrt(v.x * v.x + v.y * v.y + v.z * v.z);
            }
            catch
            {
                return 0.0;
            }
        }

        /// <summary>
        /// Relative comparison with a tolerance of one millionth of the larger magnitude. For
        /// example, 10 and 10.000005 are equal (difference 5e-6, limit 1e-5), while 10 and 10.0001
        /// are not. If both values are below Precision.eps, the result is false.
        /// </summary>
        private bool NearlyEqualLength(double a, double b)
        {
            a = Math.Abs(a);
            b = Math.Abs(b);

            double maximum = Math.Max(a, b);
            if (maximum < Precision.eps) return false;

            return Math.Abs(a - b) <= maximum * 0.000001;
        }

        /// <summary>
        /// Decides by type name: any name containing Arc, in any letter case, counts, as do
        /// ellipse-like curves with distinct endpoints. These objects are stretched by their
        /// endpoints rather than moved whole.
        /// </summary>
        private bool IsArcOrEllipseArcStretchObject(IGeoObject go)
        {
            if (go == null) return false;

            string name = go.GetType().Name ?? string.Empty;
            string fullName = go.GetType().FullName ?? name;

            if (name.IndexOf("Arc", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (fullName.IndexOf("Arc", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (name.IndexOf("EArc", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (fullName.IndexOf("EArc", StringComparison.OrdinalIgnoreCase) >= 0) return true;

            if (IsEllipseLikeCurveWithDistinctEndpoints(go)) return true;

            return false;
        }

        /// <summary>
        /// Full circles and ellipses, judged by type name, that are not arcs. They can only be
        /// translated as a whole, and only when a window contains them completely.
        /// </summary>
        private bool IsCircleOrEllipseWholeMoveOnlyObject(IGeoObject go)
        {
            if (go == null) return false;

            if (IsArcOrEllipseArcStretchObject(go)) return false;

            string name = go.GetType().Name;

            if (name.IndexOf("Circle", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (name.IndexOf("Ellipse", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (name.IndexOf("Oval", StringComparison.OrdinalIgnoreCase) >= 0) return true;

            if (string.Equals(name, "Circ", StringComparison.OrdinalIgnoreCase)) return true;

            return false;
        }

        /// <summary>
        /// Matches full type names containing Dimension, Dim or Leader, in any letter case. These
        /// objects are stretched point by point through their members.
        /// </summary>
        private bool IsDimensionOrLeaderObject(IGeoObject go)
        {
            if (go == null) return false;

            string name = go.GetType().FullName ?? go.GetType().Name;

            if (name.IndexOf("Dimension", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (name.IndexOf("Dim", StringComparison.OrdinalIgnoreCase) >= 0) return true;
            if (name.IndexOf("Leader", StringComparison.OrdinalIgnoreCase) >= 0) return true;

            return false;
        }

        /// <summary>
        /// Moves, in place, every entry of a GeoPoint or GeoPoint2D array that is inside, and
        /// counts the entries moved. Arrays of other element types are left untouched.
        /// </summary>
        private bool StretchGeoPointArray(System.Array arr, GeoVector moveVector, out int changed)
        {
            changed = 0;

            if (arr == null) return false;

            Type elementType = arr.GetType().GetElementType();

            if (elementType != typeof(GeoPoint) &&
                elementType != typeof(GeoPoint2D))
            {
                return false;
            }

            for (int i = 0; i < arr.Length; ++i)
            {
                object pointObject = arr.GetValue(i);

                GeoPoint wp;
                if (!TryPointObjectToWorld(pointObject, out wp))
                {
                    continue;
                }

                if (!DevicePointInsideStretchRect(activeView, wp))
                {
                    continue;
                }

                object movedPointObject = MovePointObjectLike(pointObject, moveVector);

                try
                {
                    arr.SetValue(movedPointObject, i);
                    changed++;
                }
                catch
                {
                }
            }

            return changed > 0;
        }

        /// <summary>
        /// Like StretchGeoPointArray, but for lists: entries that are not points or cannot be read
        /// are skipped, and moved values are assigned through the list indexer.
        /// </summary>
        private bool StretchGeoPointList(System.Collections.IList list, GeoVector moveVector, out int changed)
        {
            changed = 0;

            if (list == null || list.Count == 0) return false;

            for (int i = 0; i < list.Count; ++i)
            {
                object pointObject = null;

                try
                {
                    pointObject = list[i];
                }
                catch
                {
                    continue;
                }

                if (!(pointObject is GeoPoint) &&
                    !(pointObject is GeoPoint2D))
                {
                    continue;
                }

                GeoPoint wp;
                if (!TryPointObjectToWorld(pointObject, out wp))
                {
                    continue;
                }

                if (!DevicePointInsideStretchRect(activeView, wp))
                {
                    continue;
                }

                object movedPointObject = MovePointObjectLike(pointObject, moveVector);

                try
                {
                    list[i] = movedPointObject;
                    changed++;
                }
                catch
                {
                }
            }

            return changed > 0;
        }

        /// <summary>
        /// Keeps the reflection walks away from owner links and style attributes (Owner, Layer,
        /// ColorDef, LineWidth, LinePattern, UserData, in any letter case), so that no style value
        /// or parent link is read as a point or moved.
        /// </summary>
        private bool ShouldSkipReflectionMember(string name)
        {
            if (string.IsNullOrEmpty(name)) return true;

            if (string.Equals(name, "Owner", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(name, "Layer", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(name, "ColorDef", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(name, "LineWidth", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(name, "LinePattern", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(name, "UserData", StringComparison.OrdinalIgnoreCase)) return true;

            return false;
        }

        /// <summary>
        /// A dimension counts as having a point inside when any definition point or its dimension
        /// line reference lies in the window.
        /// </summary>
        private bool DimensionHasStretchPointInside(Dimension dimension, IView view)
        {
            if (dimension == null || view == null) return false;

            try
            {
                for (int i = 0; i < dimension.PointCount; ++i)
                {
                    GeoPoint p = dimension.GetPoint(i);
                    if (DevicePointInsideStretchRect(view, p))
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }

            try
            {
                GeoPoint dref = dimension.DimLineRef;
                if (DevicePointInsideStretchRect(view, dref))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        private void CollectDimensionControlPoints(IView view, Dimension dimension)
        {
            if (view == null || dimension == null) return;

            try
            {
                for (int i = 0; i < dimension.PointCount; ++i)
                {
                    GeoPoint p = dimension.GetPoint(i);
                    AddControlPointCandidate(view, p);
                }
            }
            catch
            {
            }

            try
            {
                GeoPoint dref = dimension.DimLineRef;
                AddControlPointCandidate(view, dref);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Moves every definition point inside the window and the dimension line reference if it is
        /// inside, then calls Recalc once after the changes. Each part is guarded separately, so a
        /// failure in one does not undo the others.
        /// </summary>
        private bool StretchDimension(Dimension dimension, GeoVector moveVector)
        {
            if (dimension == null) return false;

            bool changed = false;

            try
            {
                for (int i = 0; i < dimension.PointCount; ++i)
                {
                    GeoPoint p = dimension.GetPoint(i);
                    if (DevicePointInsideStretchRect(activeView, p))
                    {
                        dimension.SetPoint(i, p + moveVector);
                        changed = true;
                    }
                }
            }
            catch
            {
            }

            try
            {
                GeoPoint dref = dimension.DimLineRef;
                if (DevicePointInsideStretchRect(activeView, dref))
                {
                    dimension.DimLineRef = dref + moveVector;
                    changed = true;
                }
            }
            catch
            {
            }

            if (changed)
            {
                try
                {
                    dimension.Recalc();
                }
                catch
                {
                }
            }

            return changed;
        }

        /// <summary>
        /// For dimensions the known points are used. For other dimension-like or leader-like types,
        /// every readable non-indexed property and every instance field is offered as a point, an
        /// array of points or a list of points.
        /// </summary>
        private void CollectDimensionOrLeaderControlPointsByReflection(IView view, IGeoObject go)
        {
            if (view == null || go == null || !IsDimensionOrLeaderObject(go)) return;

            Dimension dim = go as Dimension;
            if (dim != null)
            {
                CollectDimensionControlPoints(view, dim);
                return;
            }

            Type t = go.GetType();

            try
            {
                System.Reflection.PropertyInfo[] props = t.GetProperties(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                for (int i = 0; i < props.Length; ++i)
                {
                    System.Reflection.PropertyInfo pi = props[i];
                    if (pi == null || !pi.CanRead) continue;
                    if (pi.GetIndexParameters().Length != 0) continue;
                    if (ShouldSkipReflectionMember(pi.Name)) continue;

                    object v = null;
                    try
                    {
                        v = pi.GetValue(go, null);
                    }
                    catch
                    {
                        continue;
                    }

                    CollectPointObjectCandidate(view, v);
                }
            }
            catch
            {
            }

            try
            {
                System.Reflection.FieldInfo[] fields = t.GetFields(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                for (int i = 0; i < fields.Length; ++i)
                {
                    System.Reflection.FieldInfo fi = fields[i];
                    if (fi == null || fi.IsStatic) continue;
                    if (ShouldSkipReflectionMember(fi.Name)) continue;

                    object v = null;
                    try
                    {
                        v = fi.GetValue(go);
                    }
                    catch
                    {
                        continue;
                    }

                    CollectPointObjectCandidate(view, v);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Adds a single point, or each point of an array or list, as a candidate. Other values are
        /// ignored.
        /// </summary>
        private void CollectPointObjectCandidate(IView view, object value)
        {
            if (view == null || value == null) return;

            GeoPoint wp;
            if (TryPointObjectToWorld(value, out wp))
            {
                AddControlPointCandidate(view, wp);
                return;
            }

            Array arr = value as Array;
            if (arr != null)
            {
                for (int i = 0; i < arr.Length; ++i)
                {
                    GeoPoint wp2;
                    if (TryPointObjectToWorld(arr.GetValue(i), out wp2))
                    {
                        AddControlPointCandidate(view, wp2);
                    }
                }
                return;
            }

            System.Collections.IList list = value as System.Collections.IList;
            if (list != null)
            {
                for (int i = 0; i < list.Count; ++i)
                {
                    GeoPoint wp2;
                    if (TryPointObjectToWorld(list[i], out wp2))
                    {
                        AddControlPointCandidate(view, wp2);
                    }
                }
                return;
            }
        }

        /// <summary>
        /// Moves the inside points of a dimension-like or leader-like object through its members:
        /// writable point properties and fields, point arrays (written back afterwards) and point
        /// lists (changed in place). Indexed properties and read-only fields are skipped.
        /// </summary>
        private bool StretchDimensionOrLeaderByReflection(IGeoObject go, GeoVector moveVector)
        {
            if (go == null || !IsDimensionOrLeaderObject(go)) return false;

            Dimension dim = go as Dimension;
            if (dim != null)
            {
                return StretchDimension(dim, moveVector);
            }

            Type t = go.GetType();
            int changed = 0;

            System.Reflection.PropertyInfo[] props;
            try
            {
                props = t.GetProperties(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);
            }
            catch
            {
                props = new System.Reflection.PropertyInfo[0];
            }

            for (int i = 0; i < props.Length; ++i)
            {
                System.Reflection.PropertyInfo pi = props[i];
                if (pi == null) continue;
                if (!pi.CanRead || !pi.CanWrite) continue;
                if (pi.GetIndexParameters().Length != 0) continue;
                if (ShouldSkipReflectionMember(pi.Name)) continue;

                Type pt = pi.PropertyType;

                try
                {
                    if (pt == typeof(GeoPoint) || pt == typeof(GeoPoint2D))
                    {
                        object oldValue = pi.GetValue(go, null);
                        GeoPoint wp;
                        if (TryPointObjectToWorld(oldValue, out wp) &&
                            DevicePointInsideStretchRect(activeView, wp))
                        {
                            object newValue = MovePointObjectLike(oldValue, moveVector);
                            pi.SetValue(go, newValue, null);
                            changed++;
                        }
                    }
                    else if (pt.IsArray)
                    {
                        object arrObject = pi.GetValue(go, null);
                        Array arr = arrObject as Array;
                        if (arr != null)
                        {
                            int localChanged;
                            if (StretchGeoPointArray(arr, moveVector, out localChanged))
                            {
                                try
                                {
                                    pi.SetValue(go, arr, null);
                                }
                                catch
                                {
                                }
                                changed += localChanged;
                            }
                        }
                    }
                    else if (typeof(System.Collections.IList).IsAssignableFrom(pt))
                    {
                        object listObject = pi.GetValue(go, null);
                        System.Collections.IList list = listObject as System.Collections.IList;
                        if (list != null)
                        {
                            int localChanged;
                            if (StretchGeoPointList(list, moveVector, out localChanged))
                            {
                                changed += localChanged;
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            System.Reflection.FieldInfo[] fields;
            try
            {
                fields = t.GetFields(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);
            }
            catch
            {
                fields = new System.Reflection.FieldInfo[0];
            }

            for (int i = 0; i < fields.Length; ++i)
            {
                System.Reflection.FieldInfo fi = fields[i];
                if (fi == null || fi.IsStatic || fi.IsInitOnly) continue;
                if (ShouldSkipReflectionMember(fi.Name)) continue;

                Type ft = fi.FieldType;

                try
                {
                    if (ft == typeof(GeoPoint) || ft == typeof(GeoPoint2D))
                    {
                        object oldValue = fi.GetValue(go);
                        GeoPoint wp;
                        if (TryPointObjectToWorld(oldValue, out wp) &&
                            DevicePointInsideStretchRect(activeView, wp))
                        {
                            object newValue = MovePointObjectLike(oldValue, moveVector);
                            fi.SetValue(go, newValue);
                            changed++;
                        }
                    }
                    else if (ft.IsArray)
                    {
                        object arrObject = fi.GetValue(go);
                        Array arr = arrObject as Array;
                        if (arr != null)
                        {
                            int localChanged;
                            if (StretchGeoPointArray(arr, moveVector, out localChanged))
                            {
                                try
                                {
                                    fi.SetValue(go, arr);
                                }
                                catch
                                {
                                }
                                changed += localChanged;
                            }
                        }
                    }
                    else if (typeof(System.Collections.IList).IsAssignableFrom(ft))
                    {
                        object listObject = fi.GetValue(go);
                        System.Collections.IList list = listObject as System.Collections.IList;
                        if (list != null)
                        {
                            int localChanged;
                            if (StretchGeoPointList(list, moveVector, out localChanged))
                            {
                                changed += localChanged;
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            if (changed > 0)
            {
                try
                {
                    // An identity Modify follows the direct member writes. It is the one call on
                    // the object's own modification path after the changes, and it leaves the
                    // coordinates as they are.
                    go.Modify(ModOp.Identity);
                }
                catch
                {
                }
                return true;
            }

            return false;
        }

        /// <summary>
        /// Central dispatch for stretching one object in place. Order matters, because the first
        /// matching handler decides the outcome. Its result, true when anything changed, feeds the
        /// change counts of the preview and of the model update.
        /// </summary>
        private bool StretchObject(IGeoObject go, GeoVector moveVector)
        {
            if (go == null) return false;

            // Whole translation by containment applies only when no control points are selected,
            // or for full circles and ellipses. With control points selected, other objects move
            // only their selected points, so a point deselected by a later window stays where it
            // is.
            if (selectedControlPoints == null || selectedControlPoints.Count == 0 || IsCircleOrEllipseWholeMoveOnlyObject(go))
            {
                if (DeviceRectContainsObjectExtent(activeView, go))
                {
                    go.Modify(ModOp.Translate(moveVector));
                    return true;
                }
            }

            // Arcs go straight to their endpoint handler and never reach the generic handlers
            // below.
            if (IsArcOrEllipseArcStretchObject(go))
            {
                ICurve arc = go as ICurve;
                if (arc != null) return StretchCurveEndpoints(arc, moveVector);
            }

            // A full circle or ellipse that is not contained is never reshaped.
            if (IsCircleOrEllipseWholeMoveOnlyObject(go))
            {
                return false;
            }

            // Tried before the type checks, so that dimensions and leaders are edited by their
            // points. For other objects it returns false at once.
            if (StretchDimensionOrLeaderByReflection(go, moveVector))
            {
                return true;
            }

            Hatch hatch = go as Hatch;
            if (hatch != null) return StretchHatch(hatch, moveVector);

            Line line = go as Line;
            if (line != null) return StretchLine(line, moveVector);

            Path path = go as Path;
            if (path != null) return StretchPath(path, moveVector);

            Block block = go as Block;
            if (block != null) return StretchBlock(block, moveVector);

            // The container and polyline reflection routes come after the known types, so that
            // Line, Path and Block always use their own handlers.
            if (StretchCompositeByReflection(go, moveVector)) return true;

            if (StretchPolylineByReflection(go, moveVector)) return true;

            ICurve curve = go as ICurve;
            if (curve != null) return StretchCurveEndpoints(curve, moveVector);

            // An object with no matching handler moves whole when its geometry, or its box,
            // touches a window.
            if (DeviceRectTouchesObjectExtent(activeView, go))
            {
                go.Modify(ModOp.Translate(moveVector));
                return true;
            }

            return false;
        }

        /// <summary>
        /// Tells whether a dimension-like or leader-like object has a defining point in the window.
        /// Dimensions use their known points. Other types are searched by reflection through every
        /// readable property and field, including arrays and lists of points.
        /// </summary>
        private bool DimensionLeaderHasStretchPointInside(IGeoObject go, IView view)
        {
            if (go == null || view == null || !IsDimensionOrLeaderObject(go)) return false;

            Dimension dim = go as Dimension;
            if (dim != null)
            {
                return DimensionHasStretchPointInside(dim, view);
            }

            Type t = go.GetType();

            try
            {
                System.Reflection.PropertyInfo[] props = t.GetProperties(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                for (int i = 0; i < props.Length; ++i)
                {
                    System.Reflection.PropertyInfo pi = props[i];
                    if (pi == null || !pi.CanRead) continue;
                    if (pi.GetIndexParameters().Length != 0) continue;
                    if (ShouldSkipReflectionMember(pi.Name)) continue;

                    object v = null;
                    try
                    {
                        v = pi.GetValue(go, null);
                    }
                    catch
                    {
                        continue;
                    }

                    if (PointObjectInsideStretchWindow(v, view))
                    {
                        return true;
                    }

                    Array arr = v as Array;
                    if (arr != null)
                    {
                        for (int j = 0; j < arr.Length; ++j)
                        {
                            if (PointObjectInsideStretchWindow(arr.GetValue(j), view))
                            {
                                return true;
                            }
                        }
                        continue;
                    }

                    System.Collections.IList list = v as System.Collections.IList;
                    if (list != null)
                    {
                        for (int j = 0; j < list.Count; ++j)
                        {
                            if (PointObjectInsideStretchWindow(list[j], view))
                            {
                                return true;
                            }
                        }
                        continue;
                    }
                }
            }
            catch
            {
            }

            try
            {
                System.Reflection.FieldInfo[] fields = t.GetFields(
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                for (int i = 0; i < fields.Length; ++i)
                {
                    System.Reflection.FieldInfo fi = fields[i];
                    if (fi == null || fi.IsStatic) continue;
                    if (ShouldSkipReflectionMember(fi.Name)) continue;

                    object v = null;
                    try
                    {
                        v = fi.GetValue(go);
                    }
                    catch
                    {
                        continue;
                    }

                    if (PointObjectInsideStretchWindow(v, view))
                    {
                        return true;
                    }

                    Array arr = v as Array;
                    if (arr != null)
                    {
                        for (int j = 0; j < arr.Length; ++j)
                        {
                            if (PointObjectInsideStretchWindow(arr.GetValue(j), view))
                            {
                                return true;
                            }
                        }
                        continue;
                    }

                    System.Collections.IList list = v as System.Collections.IList;
                    if (list != null)
                    {
                        for (int j = 0; j < list.Count; ++j)
                        {
                            if (PointObjectInsideStretchWindow(list[j], view))
                            {
                                return true;
                            }
                        }
                        continue;
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// True when the value is a point (2D or 3D) that lies inside the window under the current
        /// precedence rules.
        /// </summary>
        private bool PointObjectInsideStretchWindow(object pointObject, IView view)
        {
            if (pointObject == null || view == null) return false;

            GeoPoint wp;
            if (!TryPointObjectToWorld(pointObject, out wp))
            {
                return false;
            }

            return DevicePointInsideStretchRect(view, wp);
        }

        /// <summary>
        /// Decides which model objects a window picks. Wholly contained objects are always picked.
        /// Arcs are picked when a sampled point lies inside or their geometry touches the window.
        /// Full circles and ellipses are picked only when contained, dimensions and leaders only
        /// when a defining point is inside, and all others when they touch the window.
        /// </summary>
        private bool ShouldCollectObjectFromStretchWindow(IView view, IGeoObject go)
        {
            if (view == null || go == null || !go.IsVisible) return false;

            if (DeviceRectContainsObjectExtent(view, go))
            {
                return true;
            }

            if (IsArcOrEllipseArcStretchObject(go))
            {
                ICurve curve = go as ICurve;
                if (curve != null)
                {
                    bool curveResult = CurveHasPointInStretchRect(view, curve);
                    if (!curveResult)
                    {
                        curveResult = DeviceRectTouchesObjectExtent(view, go);
                    }

                    return curveResult;
                }
            }

            if (IsCircleOrEllipseWholeMoveOnlyObject(go))
            {
                return false;
            }

            if (IsDimensionOrLeaderObject(go))
            {
                bool dimensionResult = DimensionLeaderHasStretchPointInside(go, view);
                return dimensionResult;
            }

            return DeviceRectTouchesObjectExtent(view, go);
        }

        /// <summary>
        /// Copies attributes to the target, to each curve of a Path, and recursively to each child
        /// of a Block. Each step is guarded on its own, so one failure does not stop the rest.
        /// </summary>
        private void CopyAttributesDeep(IGeoObject target, IGeoObject source)
        {
            if (target == null || source == null) return;

            try
            {
                target.CopyAttributes(source);
            }
            catch
            {
            }

            try
            {
                Path targetPath = target as Path;
                if (targetPath != null)
                {
                    for (int i = 0; i < targetPath.CurveCount; ++i)
                    {
                        try
                        {
                            IGeoObject sub = targetPath.Curve(i) as IGeoObject;
                            if (sub != null) sub.CopyAttributes(source);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }

            try
            {
                Block targetBlock = target as Block;
                if (targetBlock != null)
                {
                    for (int i = 0; i < targetBlock.Count; ++i)
                    {
                        try
                        {
                            IGeoObject sub = targetBlock.Item(i);
                            if (sub != null) CopyAttributesDeep(sub, source);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Membership by reference identity, so two different but equal objects are both kept.
        /// </summary>
        private bool OriginalsContains(IGeoObject go)
        {
            if (go == null) return false;

            for (int i = 0; i < originals.Count; ++i)
            {
                if (ReferenceEquals(originals[i], go)) return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the index of the first selected point within the same-point tolerance, or -1
        /// when there is none.
        /// </summary>
        private int IndexOfSelectedControlPoint(GeoPoint p)
        {
            if (selectedControlPoints == null) return -1;

            for (int i = 0; i < selectedControlPoints.Count; ++i)
            {
                if (IsSameControlPoint(selectedControlPoints[i], p))
                {
                    return i;
                }
            }

            return -1;
        }

        private bool CurrentWindowAlreadyProcessedControlPoint(GeoPoint p)
        {
            if (currentWindowProcessedControlPoints == null) return false;

            for (int i = 0; i < currentWindowProcessedControlPoints.Count; ++i)
            {
                if (IsSameControlPoint(currentWindowProcessedControlPoints[i], p))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Collapses each control point feedback line and removes it from FeedBack through a
        /// Remove(IGeoObject) method found by reflection, then clears the list.
        /// </summary>
        private void HideControlPointFeedbackLines()
        {
            try
            {
                GeoPoint p = GeoPoint.Origin;

                for (int i = 0; i < controlPointFeedbackLines.Count; ++i)
                {
                    Line line = controlPointFeedbackLines[i];
                    if (line == null) continue;

                    try
                    {
                        line.SetTwoPoints(p, p);
                    }
                    catch
                    {
                    }

                    try
                    {
                        System.Reflection.MethodInfo mi = FeedBack.GetType().GetMethod(
                            "Remove",
                            System.Reflection.BindingFlags.Instance |
                            System.Reflection.BindingFlags.Public |
                            System.Reflection.BindingFlags.NonPublic,
                            null,
                            new Type[] { typeof(IGeoObject) },
                            null);

                        if (mi != null)
                        {
                            mi.Invoke(FeedBack, new object[] { line });
                        }
                    }
                    catch
                    {
                    }
                }

                controlPointFeedbackLines.Clear();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Clears the old feedback lines, then calls AddControlPointMarker for every selected point
        /// and repaints. The markers on screen come from OnRepaintControlPointMarkers, which reads
        /// selectedControlPoints directly.
        /// </summary>
        private void RebuildControlPointMarkers(IView view)
        {
            HideControlPointFeedbackLines();

            if (view == null) return;

            for (int i = 0; i < selectedControlPoints.Count; ++i)
            {
                AddControlPointMarker(view, selectedControlPoints[i]);
            }

            if (view != null) view.InvalidateAll();
        }

        /// <summary>
        /// Toggles one point. Only points inside the current window count, and each point counts
        /// once per window. A point already selected is deselected. For example, a line end caught
        /// by window 1 is selected, and caught again by window 2 it is removed.
        /// </summary>
        private void AddControlPointCandidate(IView view, GeoPoint p)
        {
            if (view == null ||!DevicePointInsideCurrentStretchRect(view, p)) return;

            if (CurrentWindowAlreadyProcessedControlPoint(p))
            {
                return;
            }

            // Recorded before the toggle, so a second object sharing this point in the same window
            // is ignored instead of toggling it back.
            currentWindowProcessedControlPoints.Add(p);

            int existingIndex = IndexOfSelectedControlPoint(p);
            if (existingIndex >= 0)
            {
                selectedControlPoints.RemoveAt(existingIndex);
                return;
            }

            selectedControlPoints.Add(p);
        }

        private void AddControlPointMarker(IView view, GeoPoint p)
        {
        }

        /// <summary>
        /// Gathers the control points of one picked object by type: hatch border corners, line
        /// ends, path vertices, dimension or leader points, polyline points, and the ends of other
        /// curves that are not full circles or ellipses. The first type that matches returns.
        /// </summary>
        private void CollectControlPointsFromObject(IView view, IGeoObject go)
        {
            if (view == null || go == null) return;

            try
            {
                Hatch hatch = go as Hatch;
                if (hatch != null && hatch.CompoundShape != null)
                {
                    foreach (Shapes.SimpleShape shape in hatch.CompoundShape.SimpleShapes)
                    {
                        CollectHatchBorderControlPoints(view, hatch, shape.Outline);

                        for (int h = 0; h < shape.NumHoles; ++h)
                        {
                            CollectHatchBorderControlPoints(view, hatch, shape.Hole(h));
                        }
                    }

                    return;
                }
            }
            catch
            {
            }

            try
            {
                Line line = go as Line;
                if (line != null)
                {
                    AddControlPointCandidate(view, line.StartPoint);
                    AddControlPointCandidate(view, line.EndPoint);
                    return;
                }
            }
            catch
            {
            }

            try
            {
                Path path = go as Path;
                if (path != null)
                {
                    GeoPoint[] vs = path.Vertices;
                    if (vs != null)
                    {
                        for (int i = 0; i < vs.Length; ++i)
                        {
                            AddControlPointCandidate(view, vs[i]);
                        }
                    }
                    return;
                }
            }
            catch
            {
            }

            try
            {
                if (IsDimensionOrLeaderObject(go))
                {
                    CollectDimensionOrLeaderControlPointsByReflection(view, go);
                    return;
                }
            }
            catch
            {
            }

            try
            {
                if (IsPolylineObject(go))
                {
                    CollectControlPointsByReflection(view, go);
                    return;
                }
            }
            catch
            {
            }

            try
            {
                ICurve curve = go as ICurve;

                if (curve != null && !IsCircleOrEllipseWholeMoveOnlyObject(go))
                {
                    AddControlPointCandidate(view, curve.StartPoint);
                    AddControlPointCandidate(view, curve.EndPoint);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Offers the start of every segment, mapped to world coordinates through the hatch plane.
        /// A border made of one closed curve has no corner points and is skipped.
        /// </summary>
        private void CollectHatchBorderControlPoints(IView view, Hatch hatch, Shapes.Border border)
        {
            if (view == null || hatch == null || border == null) return;

            Curve2D.ICurve2D[] curves = border.Segments;
            if (curves == null || curves.Length == 0) return;
            if (curves.Length == 1 && curves[0].IsClosed) return;

            for (int i = 0; i < curves.Length; ++i)
            {
                AddControlPointCandidate(view, hatch.Plane.ToGlobal(curves[i].StartPoint));
            }
        }

        /// <summary>
        /// Uses the first readable candidate property that yields an array or a list, and stops
        /// after it even if none of its entries converted to a point.
        /// </summary>
        private void CollectControlPointsByReflection(IView view, IGeoObject go)
        {
            if (view == null || go == null) return;

            Type t = go.GetType();

            string[] names = new string[]
            {
                "Vertices",
                "Vertexes",
                "Points",
                "Point",
                "GeoPoints",
                "GeoPoints2D",
                "PolylinePoints"
            };

            for (int n = 0; n < names.Length; ++n)
            {
                System.Reflection.PropertyInfo pi = t.GetProperty(names[n],
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (pi == null || !pi.CanRead) continue;

                object value = null;
                try
                {
                    value = pi.GetValue(go, null);
                }
                catch
                {
                    continue;
                }

                Array arr = value as Array;
                if (arr != null)
                {
                    for (int i = 0; i < arr.Length; ++i)
                    {
                        GeoPoint wp;
                        if (TryPointObjectToWorld(arr.GetValue(i), out wp))
                        {
                            AddControlPointCandidate(view, wp);
                        }
                    }
                    return;
                }

                System.Collections.IList list = value as System.Collections.IList;
                if (list != null)
                {
                    for (int i = 0; i < list.Count; ++i)
                    {
                        GeoPoint wp;
                        if (TryPointObjectToWorld(list[i], out wp))
                        {
                            AddControlPointCandidate(view, wp);
                        }
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Puts a point into an input by the first of SetGeoPoint, SetPoint or SetValue taking a
        /// GeoPoint, else by a writable GeoPoint property named GeoPoint, Point or Value. If none
        /// is found the input keeps no value.
        /// </summary>
        private void SetGeoPointInputValueByReflection(GeoPointInput input, GeoPoint p)
        {
            if (input == null) return;

            Type t = input.GetType();

            string[] methodNames = new string[]
            {
                "SetGeoPoint",
                "SetPoint",
                "SetValue"
            };

            for (int n = 0; n < methodNames.Length; ++n)
            {
                try
                {
                    System.Reflection.MethodInfo mi = t.GetMethod(methodNames[n],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic,
                        null,
                        new Type[] { typeof(GeoPoint) },
                        null);

                    if (mi != null)
                    {
                        mi.Invoke(input, new object[] { p });
                        return;
                    }
                }
                catch
                {
                }
            }

            string[] propNames = new string[]
            {
                "GeoPoint",
                "Point",
                "Value"
            };

            for (int n = 0; n < propNames.Length; ++n)
            {
                try
                {
                    System.Reflection.PropertyInfo pi = t.GetProperty(propNames[n],
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    if (pi != null && pi.CanWrite && pi.PropertyType == typeof(GeoPoint))
                    {
                        pi.SetValue(input, p, null);
                        return;
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Creates one fixed, optional input per selected point, numbered from 1 (for example
        /// IxviTo.Stretch.ControlPoint1, ControlPoint2), and puts the input list back together with
        /// these inputs between the corner inputs and the base input.
        /// </summary>
        private void RebuildInputListForMultipleControlPoints()
        {
            controlPointInputs.Clear();

            for (int i = 0; i < selectedControlPoints.Count; ++i)
            {
                GeoPointInput input = new GeoPointInput("IxviTo.Stretch.ControlPoint" + (i + 1).ToString());
                input.Optional = true;
                input.Fixed = true;
                SetGeoPointInputValueByReflection(input, selectedControlPoints[i]);
                controlPointInputs.Add(input);
            }

            List<InputObject> inputs = new List<InputObject>();

            inputs.Add(firstCornerInput);
            inputs.Add(secondCornerInput);

            for (int i = 0; i < controlPointInputs.Count; ++i)
            {
                inputs.Add(controlPointInputs[i]);
            }

            inputs.Add(basePointInput);
            inputs.Add(destinationPointInput);
            inputs.Add(distanceInput);

            try
            {
                object[] arr = inputs.ToArray();
                SetInput(arr);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Walks this type and each base type. It compares by reference every field, and every
        /// readable non-indexed property, whose name contains focus, current or active in any
        /// letter case against the given input.
        /// </summary>
        private bool IsFocusedInputByReflection(object input)
        {
            if (input == null) return false;

            Type t = this.GetType();

            for (Type current = t; current != null; current = current.BaseType)
            {
                try
                {
                    System.Reflection.FieldInfo[] fields = current.GetFields(
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    for (int i = 0; i < fields.Length; ++i)
                    {
                        string nm = fields[i].Name ?? string.Empty;
                        if (nm.IndexOf("focus", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            nm.IndexOf("current", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            nm.IndexOf("active", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            object v = fields[i].GetValue(this);
                            if (object.ReferenceEquals(v, input))
                            {
                                return true;
                            }
                        }
                    }
                }
                catch
                {
                }

                try
                {
                    System.Reflection.PropertyInfo[] props = current.GetProperties(
                        System.Reflection.BindingFlags.Instance |
                        System.Reflection.BindingFlags.Public |
                        System.Reflection.BindingFlags.NonPublic);

                    for (int i = 0; i < props.Length; ++i)
                    {
                        if (!props[i].CanRead || props[i].GetIndexParameters().Length != 0) continue;

                        string nm = props[i].Name ?? string.Empty;
                        if (nm.IndexOf("focus", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            nm.IndexOf("current", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            nm.IndexOf("active", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            object v = props[i].GetValue(this, null);
                            if (object.ReferenceEquals(v, input))
                            {
                                return true;
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            return false;
        }

        /// <summary>
        /// Reads the field currentInputIndex and the field InputDefinitions from ConstructAction.
        /// If either is missing, or the index is out of range, the answer is false.
        /// </summary>
        private bool IsCurrentConstructInputByReflection(object input)
        {
            if (input == null) return false;

            try
            {
                Type baseType = typeof(ConstructAction);

                System.Reflection.FieldInfo currentIndexField = baseType.GetField(
                    "currentInputIndex",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                System.Reflection.FieldInfo inputDefinitionsField = baseType.GetField(
                    "InputDefinitions",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic);

                if (currentIndexField == null || inputDefinitionsField == null) return false;

                int currentIndex = Convert.ToInt32(currentIndexField.GetValue(this));
                Array defs = inputDefinitionsField.GetValue(this) as Array;

                if (defs == null) return false;
                if (currentIndex < 0 || currentIndex >= defs.Length) return false;

                object obj = defs.GetValue(currentIndex);
                return object.ReferenceEquals(obj, input);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Lets the user leave window selection by moving focus to the base or destination input.
        /// When either is current or focused, the step jumps to it and that input is unfixed, so
        /// the mouse handlers pass later clicks to the base class.
        /// </summary>
        private bool TrySwitchFromWindowSelectionToBaseOrDestinationInput()
        {
            if (currentStep != Step.FirstCorner && currentStep != Step.SecondCorner)
            {
                return false;
            }

            if (IsCurrentConstructInputByReflection(basePointInput) ||
                IsFocusedInputByReflection(basePointInput))
            {
                currentStep = Step.BasePoint;
                if (basePointInput != null) basePointInput.Fixed = false;
                ResetSnapCursor();
                return true;
            }

            if (IsCurrentConstructInputByReflection(destinationPointInput) ||
                IsFocusedInputByReflection(destinationPointInput))
            {
                currentStep = Step.DestinationPoint;
                if (destinationPointInput != null) destinationPointInput.Fixed = false;
                ResetSnapCursor();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Called after each window. It returns to FirstCorner so another window can be dragged,
        /// unfixes all inputs, clears the typed distance direction and focuses the first corner.
        /// Moving on to the base point happens through Finish or by focusing the base input.
        /// </summary>
        private void ContinueControlWindowSelection(IView view)
        {
            HideSelectionRectangleFeedback();

            currentStep = Step.FirstCorner;

            if (firstCornerInput != null) firstCornerInput.Fixed = false;
            if (secondCornerInput != null) secondCornerInput.Fixed = false;
            if (basePointInput != null) basePointInput.Fixed = false;
            if (destinationPointInput != null) destinationPointInput.Fixed = false;
            if (distanceInput != null) distanceInput.Fixed = false;

            distanceDirection = GeoVector.NullVector;

            try
            {
                SetFocus(firstCornerInput, true);
            }
            catch
            {
            }

            ResetSnapCursor();

            if (view != null) view.InvalidateAll();
        }

        /// <summary>
        /// Scans every object of the view's model. Each eligible object the window picks is added
        /// to originals, with a new preview clone if it is not already there, and its control
        /// points are toggled. Objects picked by earlier windows stay. The return value is the
        /// number of originals, and without a stored window or a model nothing is scanned.
        /// </summary>
        private int CollectOriginalsFromStretchWindow(IView view)
        {
            if (!stretchRectValid || view == null || view.Model == null) return originals.Count;

            int checkedCount = 0;
            int foundCount = 0;

            try
            {
                // Clearing this list starts a fresh toggle record for the new window.
                currentWindowProcessedControlPoints.Clear();
            }
            catch
            {
            }

            // Restricts every test to the window just closed. The finally block resets the flag,
            // so an exception cannot leave later stretching limited to the last window.
            collectCurrentWindowOnly = true;

            try
            {
                GeoObjectList all = view.Model.AllObjects;

                for (int i = 0; i < all.Count; ++i)
                {
                    IGeoObject go = all[i];
                    if (!CanStretchObject(view, go)) continue;

                    checkedCount++;

                    if (ShouldCollectObjectFromStretchWindow(view, go))
                    {
                        foundCount++;

                        // Checked before AddUnique, so that a clone is added only for a new
                        // original and both lists stay aligned by index.
                        bool addedNewOriginal = !OriginalsContains(go);

                        originals.AddUnique(go);

                        if (addedNewOriginal)
                        {
                            try
                            {
                                previewBlock.Add(go.Clone());
                            }
                            catch
                            {
                            }
                        }

                        CollectControlPointsFromObject(view, go);
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                collectCurrentWindowOnly = false;
            }

            // Repaints and rebuilds the inputs even when nothing was found, so a window that
            // deselected points also updates the screen.
            RebuildControlPointMarkers(view);
            RebuildInputListForMultipleControlPoints();

            return originals.Count;
        }

        /// <summary>
        /// Copies geometry from each original back into its clone at the same index, which undoes
        /// earlier preview stretching. Pairs whose types differ, for example a polyline already
        /// replaced by a path in the preview, are skipped.
        /// </summary>
        private void ResetPreview()
        {
            for (int i = 0; i < originals.Count && i < previewBlock.Count; ++i)
            {
                try
                {
                    IGeoObject preview = previewBlock.Item(i);
                    IGeoObject original = originals[i];

                    if (preview == null || original == null) continue;
                    if (preview.GetType() != original.GetType()) continue;

                    preview.CopyGeometry(original);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Empties the preview by the first route the Block type offers: Clear(), RemoveAt(int)
        /// from the end, or Remove(IGeoObject) from the end. It returns true only when the count
        /// ends at zero.
        /// </summary>
        private bool TryClearPreviewBlock()
        {
            if (previewBlock == null) return false;

            try
            {
                System.Reflection.MethodInfo clearMethod = previewBlock.GetType().GetMethod(
                    "Clear",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    Type.EmptyTypes,
                    null);

                if (clearMethod != null)
                {
                    clearMethod.Invoke(previewBlock, null);
                    return previewBlock.Count == 0;
                }
            }
            catch
            {
            }

            try
            {
                System.Reflection.MethodInfo removeAtMethod = previewBlock.GetType().GetMethod(
                    "RemoveAt",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    new Type[] { typeof(int) },
                    null);

                if (removeAtMethod != null)
                {
                    while (previewBlock.Count > 0)
                    {
                        removeAtMethod.Invoke(previewBlock, new object[] { previewBlock.Count - 1 });
                    }
                    return previewBlock.Count == 0;
                }
            }
            catch
            {
            }

            try
            {
                System.Reflection.MethodInfo removeMethod = previewBlock.GetType().GetMethod(
                    "Remove",
                    System.Reflection.BindingFlags.Instance |
                    System.Reflection.BindingFlags.Public |
                    System.Reflection.BindingFlags.NonPublic,
                    null,
                    new Type[] { typeof(IGeoObject) },
                    null);

                if (removeMethod != null)
                {
                    while (previewBlock.Count > 0)
                    {
                        IGeoObject first = previewBlock.Item(previewBlock.Count - 1);
                        removeMethod.Invoke(previewBlock, new object[] { first });
                    }
                    return previewBlock.Count == 0;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Refills the preview in the order of originals, so that index i again holds the result
        /// for originals[i]. Each original becomes a rebuilt polyline path, a clone passed through
        /// StretchObject, or, when it is ineligible or fails, a plain clone. The out count holds
        /// the number of objects that changed.
        /// </summary>
        private bool TryRebuildPreviewBlockFromOriginals(GeoVector moveVector, out int changed)
        {
            changed = 0;

            if (previewBlock == null) return false;
            if (originals == null || originals.Count == 0) return false;

            // If the preview cannot be emptied, nothing is added and the caller falls back to
            // stretching the existing clones.
            if (!TryClearPreviewBlock()) return false;

            for (int i = 0; i < originals.Count; ++i)
            {
                IGeoObject original = originals[i];
                if (original != null)
                {
                    IGeoObject stretched = null;

                    try
                    {
                        if (!CanStretchObject(activeView, original))
                        {
                            stretched = original.Clone();
                            stretched.CopyAttributes(original);
                            previewBlock.Add(stretched);
                            continue;
                        }
                        IGeoObject polylineReplacement;
                        if (IsPolylineObject(original) && TryCreateStretchedPolylineReplacement(original, moveVector, out polylineReplacement) && polylineReplacement != null)
                        {
                            stretched = polylineReplacement;
                            changed++;
                        }
                        else
                        {
                            stretched = original.Clone();
                            stretched.CopyAttributes(original);

                            if (StretchObject(stretched, moveVector))
                            {
                                changed++;
                            }
                        }

                        if (stretched != null)
                        {
                            previewBlock.Add(stretched);
                        }
                    }
                    catch (Exception)
                    {
                        // A failing object still gets a plain clone, so the preview keeps one
                        // entry per original.
                        try
                        {
                            IGeoObject fallback = original.Clone();
                            fallback.CopyAttributes(original);
                            previewBlock.Add(fallback);
                        }
                        catch
                        {
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Prefers rebuilding the whole preview from the originals. If that is not possible, it
        /// restores the clones and stretches each one in place, skipping clones whose type no
        /// longer matches their original.
        /// </summary>
        private int ApplyStretchToPreview(GeoVector moveVector)
        {
            int rebuilt;
            if (TryRebuildPreviewBlockFromOriginals(moveVector, out rebuilt))
            {
                return rebuilt;
            }

            ResetPreview();

            int changed = 0;

            for (int i = 0; i < previewBlock.Count; ++i)
            {
                try
                {
                    IGeoObject go = previewBlock.Item(i);
                    if (go == null) continue;

                    if (i < originals.Count && originals[i] != null &&
                        go.GetType() != originals[i].GetType())
                    {
                        continue;
                    }

                    if (StretchObject(go, moveVector))
                    {
                        changed++;
                    }
                }
                catch (Exception)
                {
                }
            }

            return changed;
        }

        /// <summary>
        /// Always restores the clones first. Only once the destination is being chosen is the
        /// vector recomputed and applied, so a zero vector leaves the preview identical to the
        /// originals.
        /// </summary>
        private void UpdatePreview()
        {
            ResetPreview();

            if (currentStep == Step.DestinationPoint || currentStep == Step.Done)
            {
                stretchVector = destinationPoint - basePoint;

                if (!stretchVector.IsNullVector())
                {
                    ApplyStretchToPreview(stretchVector);
                }

                if (feedbackLine != null)
                {
                    feedbackLine.SetTwoPoints(basePoint, destinationPoint);
                }
            }
        }

        /// <summary>
        /// Climbs the owner chain to a Model. An owner that is neither a Model nor a geo object
        /// gives null. When the chain ends with no owner, the active view's model is used, then the
        /// project's active model.
        /// </summary>
        private Model GetModelOf(IGeoObject go)
        {
            IGeoObjectOwner owner = go != null ? go.Owner : null;
            while (owner != null)
            {
                Model model = owner as Model;
                if (model != null) return model;

                IGeoObject ownerObject = owner as IGeoObject;
                if (ownerObject != null)
                {
                    owner = ownerObject.Owner;
                }
                else
                {
                    return null;
                }
            }

            try
            {
                if (Frame != null && Frame.ActiveView != null)
                {
                    return Frame.ActiveView.Model;
                }

                if (Frame != null && Frame.Project != null)
                {
                    return Frame.Project.GetActiveModel();
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Invalidates the model's display lists and repaints every view. Failures are swallowed,
        /// so a display problem does not stop the remaining objects from being stretched.
        /// </summary>
        private void MarkModelChanged(Model model)
        {
            try
            {
                if (model != null)
                {
                    model.InvalidateDisplayLists();
                }

                if (Frame != null)
                {
                    foreach (IView view in Frame.AllViews)
                    {
                        view.InvalidateAll();
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes the stretch into the model, one original at a time. Objects that are ineligible
        /// in the current view or are not in a model are skipped. The return value is the number of
        /// objects changed.
        /// </summary>
        private int ApplyStretchToOriginals(GeoVector moveVector)
        {
            int changed = 0;

            for (int i = 0; i < originals.Count; ++i)
            {
                IGeoObject original = originals[i];
                IView currentView = activeView;
                // Falls back to the frame's active view when no view has been seen, because the
                // inside tests need a projection.
                if (currentView == null && Frame != null) currentView = Frame.ActiveView;

                if (!CanStretchObject(currentView, original)) continue;

                Model model = GetModelOf(original);
                if (model == null) continue;

                IGeoObject polylineReplacement;
                if (TryCreateStretchedPolylineReplacement(original, moveVector, out polylineReplacement) && polylineReplacement != null)
                {
                    try
                    {
                        // Attributes are copied before and after the swap, so the replacement
                        // keeps the original's attributes even if adding it to the model changes
                        // them.
                        CopyAttributesDeep(polylineReplacement, original);
                        model.Remove(original);
                        model.Add(polylineReplacement);
                        CopyAttributesDeep(polylineReplacement, original);
                        // originals keeps pointing at the object now in the model.
                        originals[i] = polylineReplacement;
                        changed++;
                        MarkModelChanged(model);
                        continue;
                    }
                    catch (Exception)
                    {
                    }
                }
                // Other objects are stretched on a clone, so a failure cannot leave the original
                // half changed.
                IGeoObject stretched = original.Clone();
                stretched.CopyAttributes(original);

                if (!StretchObject(stretched, moveVector)) continue;

                bool done = false;

                try
                {
                    // CopyGeometry keeps the original object, and therefore its identity in the
                    // model. Only when that throws is the clone swapped in as a new object.
                    original.CopyGeometry(stretched);
                    done = true;
                }
                catch
                {
                    done = false;
                }

                if (!done)
                {
                    try
                    {
                        model.Remove(original);
                        model.Add(stretched);
                        originals[i] = stretched;
                        done = true;
                    }
                    catch
                    {
                        done = false;
                    }
                }

                if (done)
                {
                    changed++;
                    MarkModelChanged(model);
                }
            }

            return changed;
        }

        /// <summary>
        /// While the second corner is pending, the rubber band follows the raw pointer pixel. While
        /// the first corner is pending, the base class is bypassed unless focus has moved to the
        /// base or destination input. All other steps go to the base class.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView vw)
        {
            activeView = vw;

            Point device = new Point(e.X, e.Y);

            if (currentStep == Step.SecondCorner)
            {
                ResetSnapCursor();
                UpdateRectangleFeedback(vw, device);
                if (vw != null) vw.InvalidateAll();
                return;
            }

            if (currentStep == Step.FirstCorner)
            {
                if (TrySwitchFromWindowSelectionToBaseOrDestinationInput())
                {
                    base.OnMouseMove(e, vw);
                    return;
                }

                ResetSnapCursor();
                return;
            }

            base.OnMouseMove(e, vw);
        }

        /// <summary>
        /// Only the left button drives the steps. The first release stores the first corner and
        /// starts the rubber band. The second release stores the window, collects its objects and
        /// points, and returns to the first corner for another window. Releases during the base and
        /// destination steps go to the base class.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView vw)
        {
            activeView = vw;

            if (e.Button != MouseButtons.Left)
            {
                base.OnMouseUp(e, vw);
                return;
            }

            if (currentStep == Step.FirstCorner || currentStep == Step.SecondCorner)
            {
                // Focus already on the base or destination input means this click is a point
                // input, not a window corner.
                if (TrySwitchFromWindowSelectionToBaseOrDestinationInput())
                {
                    base.OnMouseUp(e, vw);
                    return;
                }
            }

            Point device = new Point(e.X, e.Y);

            switch (currentStep)
            {
                case Step.FirstCorner:
                    ResetSnapCursor();

                    firstCornerDevice = device;
                    // The world corners are stored from the raw drawing plane point, but the
                    // window tests use only the pixel corners.
                    firstCornerWorld = RawWorldPoint(vw, device);
                    secondCornerDevice = device;
                    secondCornerWorld = firstCornerWorld;

                    currentStep = Step.SecondCorner;

                    if (firstCornerInput != null) firstCornerInput.Fixed = true;
                    if (secondCornerInput != null)
                    {
                        secondCornerInput.Fixed = false;
                        SetFocus(secondCornerInput, true);
                    }

                    UpdateRectangleFeedback(vw, device);
                    if (vw != null) vw.InvalidateAll();
                    return;

                case Step.SecondCorner:
                    ResetSnapCursor();

                    secondCornerDevice = device;
                    secondCornerWorld = RawWorldPoint(vw, device);

                    // Order matters: the window must be stored and marked valid before collection,
                    // which checks that state, and the rubber band is hidden only after the
                    // objects are taken.
                    AddCurrentStretchDeviceRectangle();
                    CollectOriginalsFromStretchWindow(vw);
                    HideSelectionRectangleFeedback();
                    ContinueControlWindowSelection(vw);
                    return;

                case Step.BasePoint:
                    base.OnMouseUp(e, vw);
                    return;

                case Step.DestinationPoint:
                    base.OnMouseUp(e, vw);
                    return;
            }

            base.OnMouseUp(e, vw);
        }

        /// <summary>
        /// Runs the stretch at most once: the step is set to Done before anything else, so a second
        /// call returns at once. With no originals or a zero vector nothing in the model changes,
        /// but the action still ends.
        /// </summary>
        private void ExecuteStretchAndFinish()
        {
            if (currentStep == Step.Done) return;

            currentStep = Step.Done;

            int changed = 0;

            if (originals.Count > 0 && !stretchVector.IsNullVector())
            {
                // All model edits run inside the using block of the project's UndoFrame.
                using (Frame.Project.Undo.UndoFrame)
                {
                    changed = ApplyStretchToOriginals(stretchVector);
                }
            }

            // The preview is cleared before the base class finishes, so no stretched clone stays
            // visible.
            ActiveObject = null;
            base.OnDone();
        }

        /// <summary>
        /// Finish during window selection, once something has been collected, moves on to base
        /// point entry. Finish with a destination vector runs the stretch. Any other Finish ends
        /// the action without changes. Abort clears the preview and then hands over to the base
        /// class.
        /// </summary>
        public override bool OnCommand(string MenuId)
        {
            switch (MenuId)
            {
                case "MenuId.Construct.Finish":
                    if ((currentStep == Step.FirstCorner || currentStep == Step.SecondCorner) && originals.Count > 0)
                    {
                        currentStep = Step.BasePoint;

                        if (basePointInput != null)
                        {
                            basePointInput.Fixed = false;
                            SetFocus(basePointInput, true);
                        }

                        ResetSnapCursor();
                        return true;
                    }

                    if (currentStep == Step.DestinationPoint && !stretchVector.IsNullVector())
                    {
                        ExecuteStretchAndFinish();
                        return true;
                    }

                    ActiveObject = null;
                    base.OnDone();
                    return true;

                case "MenuId.Construct.Abort":
                    ActiveObject = null;
                    return base.OnCommand(MenuId);

                default:
                    return base.OnCommand(MenuId);
            }
        }

        /// <summary>
        /// Takes the marker painter off every action view before the base class removes the action.
        /// </summary>
        public override void OnRemoveAction()
        {
            UnregisterControlPointMarkerPaintHandler();
            base.OnRemoveAction();
        }

        /// <summary>
        /// Tab on the destination input, once the base is fixed, moves focus to the distance input
        /// so a length can be typed instead of a point.
        /// </summary>
        public override bool OnTab(object sender)
        {
            if (CurrentInput == destinationPointInput && PrepareDestinationInput())
            {
                distanceInput.Fixed = false;
                SetFocus(distanceInput, true);
                return true;
            }

            return base.OnTab(sender);
        }

        /// <summary>
        /// If the command is already Done, only the base class finishing runs. If both base and
        /// destination inputs are fixed, the stretch runs with their difference. Otherwise the
        /// action stays open and focus returns to the input for the current step.
        /// </summary>
        public override void OnDone()
        {
            if (currentStep == Step.Done)
            {
                ActiveObject = null;
                base.OnDone();
                return;
            }

            if (basePointInput != null && basePointInput.Fixed &&
                destinationPointInput != null && destinationPointInput.Fixed &&
                PrepareDestinationInput())
            {
                stretchVector = destinationPoint - basePoint;
                ExecuteStretchAndFinish();
                return;
            }

            switch (currentStep)
            {
                case Step.FirstCorner:
                    if (firstCornerInput != null) SetFocus(firstCornerInput, true);
                    break;
                case Step.SecondCorner:
                    if (secondCornerInput != null) SetFocus(secondCornerInput, true);
                    break;
                case Step.BasePoint:
                    if (basePointInput != null) SetFocus(basePointInput, true);
                    break;
                case Step.DestinationPoint:
                    if (destinationPointInput != null) SetFocus(destinationPointInput, true);
                    break;
            }
        }
    }
}
