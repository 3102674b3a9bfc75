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

        /// <summary>Shows the whole model, <paramref name="factor"/> times the tight fit (1.1: 10 % margin).</summary>
        public virtual void ZoomTotal(double factor)
        {
            BoundingRect extent = ProjectedExtent(Model?.Extent ?? BoundingCube.EmptyBoundingCube);
            if (extent.IsEmpty()) return;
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

        public virtual GeoObjectList PickObjects(System.Drawing.Point MousePoint, PickMode pickMode)
        {
            throw new NotImplementedException();
        }

        /// <summary>The point in the drawing plane under the mouse (no snapping yet).</summary>
        public virtual SnapPointFinder.DidSnapModes AdjustPoint(System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            WorldPoint = Projection.DrawingPlanePoint(MousePoint);
            LastSnapMode = SnapPointFinder.DidSnapModes.DidNotSnap;
            return LastSnapMode;
        }

        public virtual SnapPointFinder.DidSnapModes AdjustPoint(GeoPoint BasePoint, System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            return AdjustPoint(MousePoint, out WorldPoint, ToIgnore);
        }

        public virtual bool IsLayerVisible(Layer l)
        {
            return true;
        }

        public virtual void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            throw new NotImplementedException();
        }

        public virtual void OnSizeChanged(Rectangle oldRectangle) { }

        public virtual void OnMouseDown(Substitutes.MouseEventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseDown(e, this);
        }

        public virtual void OnMouseMove(Substitutes.MouseEventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseMove(e, this);
        }

        public virtual void OnMouseUp(Substitutes.MouseEventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseUp(e, this);
        }

        public virtual void OnMouseWheel(Substitutes.MouseEventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseWheel(e, this);
        }

        public virtual void OnMouseLeave(EventArgs e)
        {
            Canvas?.Frame?.ActiveAction?.OnMouseLeave(e, this);
        }
    }
}
