using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Turns the view by dragging with the left mouse button: sideways about the vertical axis (the z-axis when
    /// the "Z axis up" setting is on, else the screen's up direction), up and down about the screen's horizontal
    /// axis, half a degree per pixel. The turn is about the fix point (see <see cref="ViewFixPointAction"/>), or the
    /// centre of the model, which stays where it is on the screen. Escape ends it.
    /// </summary>
    internal class ViewPointAction : Action
    {
        /// <summary>The frame setting that keeps the z-axis upright while the view turns.</summary>
        internal const string ZAxisUpSetting = "View.ZAxisUp";
        /// <summary>The frame setting with the point the view turns about (a GeoPoint).</summary>
        internal const string FixPointSetting = "View.FixPoint";

        private System.Drawing.Point? last;

        public override string GetID()
        {
            return "ViewPoint";
        }

        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            if (e.Button == Substitutes.MouseButtons.Left) last = new System.Drawing.Point(e.X, e.Y);
        }

        public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
        {
            if (!last.HasValue) return;
            Turn(vw, e.X - last.Value.X, e.Y - last.Value.Y);
            last = new System.Drawing.Point(e.X, e.Y);
        }

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            if (e.Button == Substitutes.MouseButtons.Left) last = null;
        }

        private void Turn(IView vw, int dx, int dy)
        {
            if (dx == 0 && dy == 0) return;
            Projection projection = vw.Projection;
            const double perPixel = Math.PI / 360.0;
            bool zUp = Frame != null && Frame.GetBooleanSetting(ZAxisUpSetting, false);
            GeoVector direction = projection.Direction, up = projection.ProjectionPlane.DirectionY, right = projection.ProjectionPlane.DirectionX;
            ModOp turn = ModOp.Rotate(zUp ? GeoVector.ZAxis : up, new SweepAngle(-dx * perPixel)) * ModOp.Rotate(right, new SweepAngle(-dy * perPixel));
            direction = turn * direction;
            up = zUp ? GeoVector.ZAxis : turn * up;
            // looking straight along z with z up has no defined up direction: keep the screen's one
            if (zUp && Precision.SameDirection(direction, up, true)) up = turn * projection.ProjectionPlane.DirectionY;
            GeoPoint center = Frame?.GetSetting(FixPointSetting) is GeoPoint fix ? fix : vw.Model != null && !vw.Model.Extent.IsEmpty ? vw.Model.Extent.GetCenter() : GeoPoint.Origin;
            projection.SetDirection(direction, up, new BoundingCube(center, Precision.eps), true);
            vw.InvalidateAll();
        }
    }
}
