using System;
using System.Drawing;

namespace RalveLin.Actions
{
    /// <summary>
    /// Zooms the view to a rectangle dragged with the left mouse button (shown as a rubber band), then ends.
    /// </summary>
    internal class ZoomDetailAction : Action
    {
        private System.Drawing.Point? start;

        public override string GetID()
        {
            return "Zoom.Detail";
        }

        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            if (e.Button == Substitutes.MouseButtons.Left) start = new System.Drawing.Point(e.X, e.Y);
        }

        public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
        {
            if (start.HasValue) vw.Canvas?.SetRubberBand(Band(start.Value, e), false);
        }

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            if (!start.HasValue || e.Button != Substitutes.MouseButtons.Left) return;
            Rectangle band = Band(start.Value, e);
            start = null;
            vw.Canvas?.ClearRubberBand();
            // a click without dragging zooms in about the click point
            if (band.Width < 3 || band.Height < 3) (vw as ViewBase)?.ZoomAt(new System.Drawing.Point(e.X, e.Y), 2.0);
            else (vw as ViewBase)?.ZoomToWindowRect(band);
            RemoveThisAction();
        }

        private static Rectangle Band(System.Drawing.Point start, Substitutes.MouseEventArgs e)
        {
            return Rectangle.FromLTRB(Math.Min(start.X, e.X), Math.Min(start.Y, e.Y), Math.Max(start.X, e.X), Math.Max(start.Y, e.Y));
        }
    }
}
