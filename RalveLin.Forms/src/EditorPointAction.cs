/*
 * Collects count points from the user, one GeoPointInput each, and passes a copy of them to
 * completed when the construct action is done. With rectangle set, every entered point is
 * flattened to z = 0, and the preview draws an axis-aligned rectangle from the first two points;
 * otherwise a line joins them. While active, a paint handler in all views also draws a small lime
 * box-and-cross marker at the last snapped position. Removal unregisters the handler and repaints
 * each view.
 */
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs; using System;
using System.Drawing;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;

namespace RalveLin.Forms;

internal sealed class EditorPointAction : ConstructAction
{
    private readonly int count;
    private readonly bool rectangle;
    private readonly Action<GeoPoint[]> completed;
    /// <summary>
    /// Filled through the input events; entries not entered yet keep the default GeoPoint.
    /// </summary>
    private readonly GeoPoint[] points;
    private GeoPointInput[]? pointInputs;
    private GeoPoint? snapPreview;
    private bool finished;

    public EditorPointAction(int count, bool rectangle, Action<GeoPoint[]> completed)
    {
        this.count = count;
        this.rectangle = rectangle;
        this.completed = completed;
        points = new GeoPoint[count];
    }

    public override string GetID() => "DynamicBlock.Editor.Points[LeaveSelectProperties]";

    public override void OnSetAction()
    {
        TitleId = "DynamicBlock.Editor.Points";
        pointInputs = new GeoPointInput[count];
        for (int i = 0; i < count; ++i)
        {
            int index = i;
            pointInputs[i] = new GeoPointInput(i == 0 ? "DynamicBlock.Editor.FirstPoint" : "DynamicBlock.Editor.NextPoint")
            {
                DefinesBasePoint = i == 0,
            };
            pointInputs[i].GetGeoPointEvent += () => points[index];
            pointInputs[i].SetGeoPointEvent += p => points[index] = rectangle ? new GeoPoint(p.x, p.y, 0.0) : p;
            // Tracks only the snap state: a snapped position sets the marker, and no snap clears
            // it.
            pointInputs[i].SetGeoPointExEvent += (p, mode) =>
            {
                snapPreview = mode switch
                {
                    SnapPointFinder.DidSnapModes.None or SnapPointFinder.DidSnapModes.DidNotSnap => null,
                    _ => p,
                };
                return true;
            };
        }
        SetInput(pointInputs);
        base.OnSetAction();
        foreach (IView view in Frame.AllViews)
            view.SetPaintHandler(PaintBuffer.DrawingAspect.Special, Paint);
    }

    public override void OnRemoveAction()
    {
        foreach (IView view in Frame.AllViews)
        {
            view.RemovePaintHandler(PaintBuffer.DrawingAspect.Special, Paint);
            view.InvalidateAll();
        }
        base.OnRemoveAction();
    }

    public override void OnMouseMove(MouseEventArgs e, IView view)
    {
        base.OnMouseMove(e, view);
        // The special layer is repainted on each move so the marker and preview follow the
        // pointer.
        view.Invalidate(PaintBuffer.DrawingAspect.Special, view.DisplayRectangle);
    }

    public override void OnDone()
    {
        // Guarded so completed fires at most once.
        if (finished)
            return;
        finished = true;
        // The copy is taken before base.OnDone, so the callback receives its own array.
        GeoPoint[] result = (GeoPoint[])points.Clone();
        base.OnDone();
        completed(result);
    }

    public override void OnMouseLeave(EventArgs e, IView view)
    {
        base.OnMouseLeave(e, view);
        // Leaving the view hides the marker.
        snapPreview = null;
        view.Invalidate(PaintBuffer.DrawingAspect.Special, view.DisplayRectangle);
    }

    private void Paint(Rectangle extent, IView view, IPaintTo3D paint)
    {
        if (snapPreview is not null)
        {
            PointF screen = view.Projection.ProjectF(snapPreview.Value);
            int x = (int)Math.Round(screen.X), y = (int)Math.Round(screen.Y);
            var dpi = ((view.Canvas as System.Windows.Forms.Control)?.ScreenDpi ?? 96);
            // The half size scales with DPI and never drops below 4. At 96 dpi it is 5, giving a
            // 10-pixel box; at 144 dpi Math.Round(7.5) gives 8.
            int half = Math.Max(4, (int)Math.Round(5 * dpi / 96.0));
            // The state is restored afterwards, so the z-buffer and line style changes don't carry
            // into the line preview below.
            paint.PushState();
            try
            {
                paint.UseZBuffer(false);
                paint.SetLineWidth(null);
                paint.SetLinePattern(null, 0);
                paint.SetColor(Color.Lime, 0);
                paint.Line2D(x - half, y - half, x + half, y - half);
                paint.Line2D(x + half, y - half, x + half, y + half);
                paint.Line2D(x + half, y + half, x - half, y + half);
                paint.Line2D(x - half, y + half, x - half, y - half);
                paint.Line2D(x - half, y, x + half, y);
                paint.Line2D(x, y - half, x, y + half);
            }
            finally
            {
                paint.PopState();
            }
        }
        // The preview needs at least two points, with the first one fixed; b may still be the
        // default until the second point arrives.
        if (count < 2 || pointInputs is null || !pointInputs[0].Fixed)
            return;
        paint.SetColor(Color.Orange, 0);
        GeoPoint a = points[0], b = points[1];
        // With a = (0,0) and b = (4,3), the outline runs (0,0), (4,0), (4,3), (0,3) and back to
        // (0,0), all at z = 0.
        paint.Polyline(rectangle
            ? new[] { a, new GeoPoint(b.x, a.y, 0.0), b, new GeoPoint(a.x, b.y, 0.0), a }
            : new[] { a, b });
    }
}
