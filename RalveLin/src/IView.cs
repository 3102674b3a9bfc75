/*
 * Declares a view that a canvas shows: it pairs a model with a projection and a projected model,
 * and it receives paint, size and mouse input from the canvas it is connected to. Paint handlers
 * are registered per drawing aspect, and invalidation can target one aspect and rectangle or the
 * whole view.
 */
using System.Drawing;
using RalveLin.Actions;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A view shown in a canvas: a model view, a layout view or an animated view.
    /// </summary>
    public interface IView
    {
        string Name { get; }
        Model Model { get; }
        Projection Projection { get; set; }
        ProjectedModel ProjectedModel { get; }
        ICanvas Canvas { get; }
        Rectangle DisplayRectangle { get; }
        SnapPointFinder.DidSnapModes LastSnapMode { get; }
        IGeoObject LastSnapObject { get; }
        void Connect(ICanvas canvas);
        void Disconnect(ICanvas canvas);
        void SetPaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler);
        void RemovePaintHandler(PaintBuffer.DrawingAspect aspect, PaintView paintHandler);
        void Invalidate(PaintBuffer.DrawingAspect aspect, Rectangle ToInvalidate);
        void InvalidateAll();
        void ZoomTotal(double factor);
        void SetCursor(string cursor);
        void ClearPolarTrackingLine();
        GeoObjectList PickObjects(System.Drawing.Point MousePoint, PickMode pickMode = PickMode.normal);
        /// <summary>
        /// Turns a mouse position into a world point with snapping, skips the objects in ToIgnore
        /// and returns which snap took place; the overload below also takes a base point.
        /// </summary>
        SnapPointFinder.DidSnapModes AdjustPoint(System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore);
        SnapPointFinder.DidSnapModes AdjustPoint(GeoPoint BasePoint, System.Drawing.Point MousePoint, out GeoPoint WorldPoint, GeoObjectList ToIgnore);
        bool IsLayerVisible(Attribute.Layer l);
        void OnPaint(System.Windows.Forms.PaintEventArgs e);
        void OnSizeChanged(Rectangle oldRectangle);
        void OnMouseDown(Substitutes.MouseEventArgs e);
        void OnMouseMove(Substitutes.MouseEventArgs e);
        void OnMouseUp(Substitutes.MouseEventArgs e);
        void OnMouseWheel(Substitutes.MouseEventArgs e);
        void OnMouseLeave(System.EventArgs e);
    }
}
