using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// The view of a Layout: the paper with its patches, shown in a canvas, printed and previewed.
    /// </summary>
    public class LayoutView : IView
    {
        public delegate void RepaintActionDelegate(IView view, IPaintTo3D paintTo3D);

        private readonly Project project;
        private readonly Dictionary<Layer, bool> paperLayerVisibility = new Dictionary<Layer, bool>();

        /// <summary>
        /// Maps paper coordinates (mm) to the window (pixels).
        /// </summary>
        public ModOp2D layoutToScreen;

        /// <summary>
        /// Called when the view is repainted, so that an action can paint its feedback.
        /// </summary>
        public event RepaintActionDelegate RepaintActionEvent;

        public LayoutView(Layout layout, Project project)
        {
            Layout = layout;
            this.project = project;
            layoutToScreen = ModOp2D.Identity;
            Projection = new Projection(Projection.StandardProjection.FromTop);
        }

        public Layout Layout { get; }

        public string Name
        {
            get { return Layout.Name; }
        }

        public Model Model
        {
            get { return Layout.PaperModel; }
        }

        public Projection Projection { get; set; }

        public ProjectedModel ProjectedModel
        {
            get { return null; }
        }

        public ICanvas Canvas { get; private set; }

        public Rectangle DisplayRectangle
        {
            get { return Canvas == null ? Rectangle.Empty : Canvas.ClientRectangle; }
        }

        public SnapPointFinder.DidSnapModes LastSnapMode { get; private set; }

        public void Connect(ICanvas canvas)
        {
            Canvas = canvas;
        }

        public void Disconnect(ICanvas canvas)
        {
            if (ReferenceEquals(Canvas, canvas)) Canvas = null;
        }

        /// <summary>
        /// False for a paper layer that was switched off in this view.
        /// </summary>
        public bool IsLayerVisible(Layer l)
        {
            return l == null || !paperLayerVisibility.TryGetValue(l, out bool visible) || visible;
        }

        public void SetPaperLayerVisibility(Layer layer, bool visible)
        {
            paperLayerVisibility[layer] = visible;
        }

        public bool IsViewAnnotationVisible(IGeoObject annotation)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IGeoObject> GetDetailAnnotations()
        {
            throw new NotImplementedException();
        }

        public Face[] PickDrawingPlanarFaces(LayoutPatch patch, System.Drawing.Point mousePoint)
        {
            throw new NotImplementedException();
        }

        public void PaintDrawingEdgeSelection(LayoutPatch patch, IEnumerable<IGeoObject> edges, Color? color, IPaintTo3D paintTo3D)
        {
            throw new NotImplementedException();
        }

        public void UpdateAssociativeDimensionsForPatch(LayoutPatch patch, bool notify)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Rebuilds the display after the layout changed.
        /// </summary>
        public void Refresh()
        {
            InvalidateAll();
        }

        public void Repaint()
        {
            InvalidateAll();
        }

        public void Print(PrintDocument document)
        {
            throw new NotImplementedException();
        }

        public Bitmap CreatePreviewBitmap(int width, int height)
        {
            throw new NotImplementedException();
        }

        public void SetPaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler)
        {
            throw new NotImplementedException();
        }

        public void RemovePaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler)
        {
            throw new NotImplementedException();
        }

        public void Invalidate(PaintBuffer.DrawingAspect aspect, Rectangle ToInvalidate)
        {
            Canvas?.Invalidate();
        }

        public void InvalidateAll()
        {
            Canvas?.Invalidate();
        }

        public void ZoomTotal(double factor)
        {
            throw new NotImplementedException();
        }

        public void SetCursor(string cursor)
        {
            if (Canvas != null) Canvas.Cursor = cursor;
        }

        public void ClearPolarTrackingLine()
        {
        }

        public GeoObjectList PickObjects(System.Drawing.Point MousePoint, PickMode pickMode)
        {
            throw new NotImplementedException();
        }

        public SnapPointFinder.DidSnapModes AdjustPoint(System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            throw new NotImplementedException();
        }

        public SnapPointFinder.DidSnapModes AdjustPoint(GeoPoint BasePoint, System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore)
        {
            throw new NotImplementedException();
        }

        public void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            throw new NotImplementedException();
        }

        public void OnSizeChanged(Rectangle oldRectangle)
        {
            throw new NotImplementedException();
        }

        public void OnMouseDown(Substitutes.MouseEventArgs e)
        {
            throw new NotImplementedException();
        }

        public void OnMouseMove(Substitutes.MouseEventArgs e)
        {
            throw new NotImplementedException();
        }

        public void OnMouseUp(Substitutes.MouseEventArgs e)
        {
            throw new NotImplementedException();
        }

        public void OnMouseWheel(Substitutes.MouseEventArgs e)
        {
            throw new NotImplementedException();
        }

        public void OnMouseLeave(EventArgs e)
        {
        }
    }
}
