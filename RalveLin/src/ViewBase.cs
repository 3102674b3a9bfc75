using System;
using System.Collections.Generic;
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// What the views share: the canvas they are shown in, the projection, the paint handlers of
    /// the actions, picking and the mouse point in world coordinates.
    /// </summary>
    public abstract class ViewBase : IView
    {
        private readonly Dictionary<PaintBuffer.DrawingAspect, PaintView> paintHandlers = new Dictionary<PaintBuffer.DrawingAspect, PaintView>();
        private Projection projection;

        protected ViewBase(Model model, Projection projection)
        {
            Model = model;
            this.projection = projection ?? new Projection(Projection.StandardProjection.FromTop);
        }

        public string Name { get; set; }
        public Model Model { get; protected set; }
        public virtual Projection Projection
        {
            get { return projection; }
            set { projection = value; }
        }
        public virtual ProjectedModel ProjectedModel => null;
        public ICanvas Canvas { get; private set; }
        public Rectangle DisplayRectangle => Canvas != null ? Canvas.ClientRectangle : Rectangle.Empty;
        public SnapPointFinder.DidSnapModes LastSnapMode { get; protected set; }
        public IGeoObject LastSnapObject { get; protected set; }

        public virtual void Connect(ICanvas canvas)
        {
            Canvas = canvas;
        }

        public virtual void Disconnect(ICanvas canvas)
        {
            if (ReferenceEquals(Canvas, canvas)) Canvas = null;
        }

        public void SetPaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler)
        {
            paintHandlers.TryGetValue(aspect, out PaintView existing);
            paintHandlers[aspect] = (PaintView)Delegate.Combine(existing, paintHandler);
        }

        public void RemovePaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler)
        {
            if (!paintHandlers.TryGetValue(aspect, out PaintView existing)) return;
            PaintView rest = (PaintView)Delegate.Remove(existing, paintHandler);
            if (rest == null) paintHandlers.Remove(aspect);
            else paintHandlers[aspect] = rest;
        }

        /// <summary>Calls the paint handlers of one aspect.</summary>
        protected void PaintHandlers(PaintBuffer.DrawingAspect aspect, Rectangle extent, IPaintTo3D paintTo3D)
        {
            if (paintHandlers.TryGetValue(aspect, out PaintView handler)) handler(extent, this, paintTo3D);
        }

        public void Invalidate(PaintBuffer.DrawingAspect aspect, Rectangle ToInvalidate)
        {
            Canvas?.Invalidate();
        }

        public void InvalidateAll()
        {
            Canvas?.Invalidate();
        }

        /// <summary>Shows the whole model, <paramref name="factor"/> times the tight fit (1.1: 10 % margin); an empty one with the origin in the middle.</summary>
        public virtual void ZoomTotal(double factor)
        {
            BoundingRect extent = ProjectedExtent(Model?.Extent ?? BoundingCube.EmptyBoundingCube);
            PointF origin = Projection.ProjectF(GeoPoint.Origin);
            if (extent.IsEmpty()) { centredEmpty = true; Scroll(DisplayRectangle.Left + DisplayRectangle.Width / 2 - origin.X, DisplayRectangle.Top + DisplayRectangle.Height / 2 - origin.Y); return; }
            ZoomToRect(extent, factor);
        }

        /// <summary>The extent of a cube in the (unscaled) projection plane.</summary>
        protected BoundingRect ProjectedExtent(BoundingCube cube)
        {
            BoundingRect res = BoundingRect.EmptyBoundingRect;
            if (cube.IsEmpty) return res;
            foreach (GeoPoint p in cube.Points) res.MinMax(Projection.ProjectUnscaled(p));
            return res;
        }

        /// <summary>Places the projection so that <paramref name="rect"/> (projection plane) fills the canvas,
        /// enlarged by <paramref name="factor"/>, centred.</summary>
        protected void ZoomToRect(BoundingRect rect, double factor)
        {
            Rectangle display = DisplayRectangle;
            if (display.Width <= 0 || display.Height <= 0 || rect.IsEmpty()) return;
            double width = Math.Max(rect.Width, Precision.eps), height = Math.Max(rect.Height, Precision.eps);
            double f = Math.Min(display.Width / width, display.Height / height) / Math.Max(factor, Precision.eps);
            double cx = (rect.Left + rect.Right) / 2.0, cy = (rect.Bottom + rect.Top) / 2.0;
            Projection.SetPlacement(f, display.Left + display.Width / 2.0 - f * cx, display.Top + display.Height / 2.0 + f * cy);
            InvalidateAll();
        }

        public void SetCursor(string cursor)
        {
            if (Canvas != null) Canvas.Cursor = cursor;
        }

        public virtual void ClearPolarTrackingLine() { }

        /// <summary>Size in pixels of the square around the mouse that picking and snapping look at (half width).</summary>
        protected internal int PickRadius => Canvas?.Frame?.GetIntSetting("Select.PickRadius", 5) ?? 5;

        /// <summary>The visible objects under the mouse (a square of <see cref="PickRadius"/> pixels around it); whole objects and
        /// faces the nearest to the viewer first; with a single-object mode only the one nearest to the viewer.</summary>
        public virtual GeoObjectList PickObjects(System.Drawing.Point MousePoint, PickMode pickMode)
        {
            GeoObjectList res = new GeoObjectList();
            if (Model == null) return res;
            int r = PickRadius;
            Projection.PickArea area = Projection.GetPickSpace(new Rectangle(MousePoint.X - r, MousePoint.Y - r, 2 * r, 2 * r));
            bool faces = pickMode == PickMode.onlyFaces || pickMode == PickMode.singleFace;
            bool edges = pickMode == PickMode.onlyEdges || pickMode == PickMode.singleEdge;
            foreach (IGeoObject go in edges ? VisibleEdgeCurves() : VisibleObjects(faces))
            {
                if (go.HitTest(area, false)) res.Add(go);
            }
            bool single = pickMode == PickMode.single || pickMode == PickMode.singleFace || pickMode == PickMode.singleEdge;
            if ((single || faces || pickMode == PickMode.normal) && res.Count > 1)
            {
                // nearest to the viewer first, along the viewing ray through the mouse; of those as near (one plane seen square
                // on), the places of curves go to the curves nearest to the ray (on the screen, to the mouse) first, other objects
                // keep theirs
                Axis beam = Projection.PointBeam(MousePoint);
                double precision = Projection.DeviceToWorldFactor * r;
                Plane plane = Projection.ProjectionPlane;
                Func<IGeoObject, double> depth = go => go.Position(beam.Location, beam.Direction, precision);
                res = new GeoObjectList(System.Linq.Enumerable.OrderBy(res, depth));
                Queue<ICurve> curves = new Queue<ICurve>(System.Linq.Enumerable.ThenBy(System.Linq.Enumerable.OrderBy(System.Linq.Enumerable.OfType<ICurve>(res), go => depth((IGeoObject)go)),
                    curve => Geometry.DistPL(curve.PointAt(Math.Max(0.0, Math.Min(1.0, curve.PositionOf(beam.Location, plane)))), beam)));
                res = new GeoObjectList(System.Linq.Enumerable.Select(res, go => go is ICurve ? (IGeoObject)curves.Dequeue() : go));
                if (single) res = new GeoObjectList(res[0]);
            }
            return res;
        }

        /// <summary>The objects of the model that are shown (visible, on a visible layer); with faces the faces of solids and shells.</summary>
        private System.Collections.Generic.IEnumerable<IGeoObject> VisibleObjects(bool faces)
        {
            foreach (IGeoObject go in Model)
            {
                if (!go.IsVisible || (go.Layer != null && !IsLayerVisible(go.Layer))) continue;
                if (faces && go is Solid solid) foreach (Face f in solid.Faces) yield return f;
                else if (faces && go is Shell shell) foreach (Face f in shell.Faces) yield return f;
                else yield return go;
            }
        }

        /// <summary>The curves of the edges of the shown solids and shells (their owner is the edge).</summary>
        private System.Collections.Generic.IEnumerable<IGeoObject> VisibleEdgeCurves()
        {
            foreach (IGeoObject go in VisibleObjects(false))
            {
                Edge[] edges = go is Solid solid ? solid.Edges : go is Shell shell ? shell.Edges : new Edge[0];
                foreach (Edge edge in edges)
                {
                    if (edge.Curve3D is IGeoObject curve) yield return curve;
                }
            }
        }

        /// <summary>The point in the drawing plane under the mouse, snapped as the frame's snap modes say.</summary>
        public virtual SnapPointFinder.DidSnapModes AdjustPoint(System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            return Snap(MousePoint, out WorldPoint, ToIgnore, false, GeoPoint.Origin);
        }

        /// <summary>Like the other AdjustPoint; the base point allows drop points (perpendicular feet) from it.</summary>
        public virtual SnapPointFinder.DidSnapModes AdjustPoint(GeoPoint BasePoint, System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            return Snap(MousePoint, out WorldPoint, ToIgnore, true, BasePoint);
        }

        /// <summary>Every shown object offers its snap points to a <see cref="SnapPointFinder"/>; the best one within the pick radius
        /// wins. Without an object point the grid (when switched on) or the plain drawing plane point is taken.</summary>
        private SnapPointFinder.DidSnapModes Snap(System.Drawing.Point mousePoint, out GeoPoint worldPoint, GeoObjectList toIgnore, bool basePointValid, GeoPoint basePoint)
        {
            IFrame frame = Canvas?.Frame;
            SnapPointFinder.SnapModes modes = frame != null ? frame.SnapMode : SnapPointFinder.SnapModes.SNAP_POINT;
            SnapPointFinder spf = new SnapPointFinder();
            spf.Init(mousePoint, Projection, modes, PickRadius);
            spf.BasePointValid = basePointValid;
            spf.BasePoint = basePoint;
            if (Model != null)
            {
                foreach (IGeoObject go in VisibleObjects(false))
                {
                    if (toIgnore != null && toIgnore.Contains(go)) continue;
                    go.FindSnapPoint(spf);
                }
                if (spf.SnapToIntersectionPoint)
                {
                    // where two of the curves under the mouse cross
                    GeoObjectList near = PickObjects(mousePoint, PickMode.normal);
                    if (toIgnore != null) near.RemoveAll(go => toIgnore.Contains(go));
                    for (int i = 0; i < near.Count; ++i)
                    {
                        for (int j = i + 1; j < near.Count; ++j)
                        {
                            if (!(near[i] is ICurve c1) || !(near[j] is ICurve c2)) continue;
                            Curves.Intersect(c1, c2, out _, out _, out GeoPoint[] crossings);
                            foreach (GeoPoint p in crossings) spf.Check(p, near[i], SnapPointFinder.DidSnapModes.DidSnapCurveInterMedian);
                        }
                    }
                }
                if (spf.SnapToFaceSurface)
                {
                    // the point of a shown face under the mouse, the nearest to the viewer
                    Axis beam = Projection.PointBeam(mousePoint);
                    GeoPoint best = GeoPoint.Invalid;
                    Face bestFace = null;
                    foreach (IGeoObject go in PickObjects(mousePoint, PickMode.onlyFaces))
                    {
                        if (!(go is Face face) || (toIgnore != null && toIgnore.Contains(((face.Owner as Shell)?.Owner ?? face.Owner) as IGeoObject))) continue;
                        foreach (GeoPoint p in face.GetLineIntersection(beam.Location, beam.Direction))
                        {
                            if (!best.IsValid || (p - best) * beam.Direction < 0) { best = p; bestFace = face; }
                        }
                    }
                    spf.Check(best, bestFace, SnapPointFinder.DidSnapModes.DidSnapToFaceSurface);
                }
            }
            worldPoint = spf.SourcePoint3D;
            LastSnapObject = spf.SnapObject;
            if (spf.DidSnap != SnapPointFinder.DidSnapModes.DidNotSnap)
            {
                worldPoint = spf.SnapPoint;
            }
            else if ((modes & SnapPointFinder.SnapModes.GRID) != 0)
            {
                double grid = frame?.GetDoubleSetting("Grid.Distance", 10.0) ?? 10.0;
                if (grid > 0.0)
                {
                    Plane plane = Projection.DrawingPlane;
                    GeoPoint2D p = plane.Project(worldPoint);
                    worldPoint = plane.ToGlobal(new GeoPoint2D(Math.Round(p.x / grid) * grid, Math.Round(p.y / grid) * grid));
                    LastSnapMode = SnapPointFinder.DidSnapModes.DidSnapToGridPoint;
                    return LastSnapMode;
                }
            }
            LastSnapMode = spf.DidSnap;
            return LastSnapMode;
        }

        public virtual bool IsLayerVisible(Layer l)
        {
            return true;
        }

        /// <summary>Paints into the canvas' <see cref="ICanvas.PaintTo3D"/>: the background handlers, the shown objects of the
        /// model, the selection and the feedback of the running actions, then the other handlers in the order of the aspects.</summary>
        public virtual void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            IPaintTo3D paintTo3D = Canvas?.PaintTo3D;
            if (paintTo3D == null) return;
            Rectangle extent = e != null ? e.ClipRectangle : DisplayRectangle;
            PaintHandlers(PaintBuffer.DrawingAspect.Background, extent, paintTo3D);
            if (Model != null)
            {
                // the live section cuts the model (and its selection) and shows the cut faces where they face the viewer
                bool live = SectionPlaneManager.TryGetLivePlane(Model, out Plane section);
                if (live) paintTo3D.SetClipPlane(section);
                foreach (IGeoObject go in VisibleObjects(false)) go.PaintTo3D(paintTo3D);
                if (live && section.Normal * Projection.Direction < 0.0) foreach (Face cap in SectionPlaneIntersection.CreateLiveCaps(Model, section)) cap.PaintTo3D(paintTo3D);
            }
            PaintHandlers(PaintBuffer.DrawingAspect.Drawing, extent, paintTo3D);
            Actions.Action[] actions = (Canvas.Frame as FrameImpl)?.Actions ?? (Canvas.Frame?.ActiveAction != null ? new[] { Canvas.Frame.ActiveAction } : new Actions.Action[0]);
            paintTo3D.PushState();
            paintTo3D.SelectMode = true;
            // an object of another model (the model's selection seen on a layout sheet, the sheet's in the model) is not shown here
            foreach (Actions.Action action in actions) foreach (IGeoObject go in action.FeedBack.SelectedObjects) if (!(go.Owner is Model owner) || owner == Model) go.PaintTo3D(paintTo3D);
            paintTo3D.SelectMode = false;
            paintTo3D.PopState();
            paintTo3D.SetClipPlane(null);
            PaintHandlers(PaintBuffer.DrawingAspect.Select, extent, paintTo3D);
            foreach (Actions.Action action in actions)
            {
                foreach (IGeoObject go in action.FeedBack.NormalObjects) go.PaintTo3D(paintTo3D);
                paintTo3D.Blending(true);
                foreach (IGeoObject go in action.FeedBack.TransparentObjects) go.PaintTo3D(paintTo3D);
                paintTo3D.Blending(false);
                action.FeedBack.PaintTo(paintTo3D);
            }
            PaintHandlers(PaintBuffer.DrawingAspect.Active, extent, paintTo3D);
            PaintHandlers(PaintBuffer.DrawingAspect.Action, extent, paintTo3D);
            PaintHandlers(PaintBuffer.DrawingAspect.Special, extent, paintTo3D);
            PaintHandlers(PaintBuffer.DrawingAspect.UserInterface, extent, paintTo3D);
        }

        private bool centredEmpty;

        /// <summary>A canvas not painted yet (still being laid out) places an empty model again that <see cref="ZoomTotal"/> placed (a view read with its drawing keeps its saved placement).</summary>
        public virtual void OnSizeChanged(Rectangle oldRectangle) { if (centredEmpty && oldRectangle.IsEmpty && Model?.Extent.IsEmpty == true) ZoomTotal(1.1); }

        private System.Drawing.Point? panStart;

        /// <summary>The middle button drags (pans) the view; everything goes to the active action too.</summary>
        public virtual void OnMouseDown(Substitutes.MouseEventArgs e)
        {
            if (e.Button == Substitutes.MouseButtons.Middle) panStart = new System.Drawing.Point(e.X, e.Y);
            Canvas?.Frame?.ActiveAction?.OnMouseDown(e, this);
        }

        public virtual void OnMouseMove(Substitutes.MouseEventArgs e)
        {
            if (panStart.HasValue)
            {
                Scroll(e.X - panStart.Value.X, e.Y - panStart.Value.Y);
                panStart = new System.Drawing.Point(e.X, e.Y);
            }
            Canvas?.Frame?.ActiveAction?.OnMouseMove(e, this);
        }

        public virtual void OnMouseUp(Substitutes.MouseEventArgs e)
        {
            if (e.Button == Substitutes.MouseButtons.Middle) panStart = null;
            Canvas?.Frame?.ActiveAction?.OnMouseUp(e, this);
        }

        /// <summary>The wheel zooms about the mouse position (one notch: factor 1.2); the active action sees it too.</summary>
        public virtual void OnMouseWheel(Substitutes.MouseEventArgs e)
        {
            if (e.Delta != 0) ZoomAt(new System.Drawing.Point(e.X, e.Y), Math.Pow(1.2, e.Delta / 120.0));
            Canvas?.Frame?.ActiveAction?.OnMouseWheel(e, this);
        }

        /// <summary>Moves the picture by (<paramref name="dx"/>, <paramref name="dy"/>) pixels.</summary>
        public void Scroll(double dx, double dy)
        {
            Projection.GetPlacement(out double f, out double x, out double y);
            Projection.SetPlacement(f, x + dx, y + dy);
            InvalidateAll();
        }

        /// <summary>Enlarges the picture by <paramref name="factor"/>, keeping the world point under <paramref name="center"/> in place.</summary>
        public void ZoomAt(System.Drawing.Point center, double factor)
        {
            if (factor <= 0.0 || !double.IsFinite(factor)) return;
            Projection.GetPlacement(out double f, out double x, out double y);
            Projection.SetPlacement(f * factor, center.X - (center.X - x) * factor, center.Y - (center.Y - y) * factor);
            InvalidateAll();
        }

        /// <summary>Shows the window rectangle <paramref name="rect"/> (pixels) as large as possible.</summary>
        public void ZoomToWindowRect(Rectangle rect)
        {
            if (rect.Width <= 0 || rect.Height <= 0) return;
            ZoomToRect(Projection.BoundingRectWorld2d(rect.Left, rect.Right, rect.Bottom, rect.Top), 1.0);
        }

        public virtual void OnMouseLeave(EventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseLeave(e, this);
        }
    }
}
