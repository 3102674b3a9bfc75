using System;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Finds the curve under the mouse that a block with an alignment parameter aligns to.
    /// </summary>
    public static class DynamicAlignmentPicking
    {
        /// <summary>The curve picked under the mouse (not the previewed reference itself): the point of the curve nearest
        /// to the mouse in <paramref name="plane"/> and the curve's direction there; false when no curve is under the mouse.</summary>
        public static bool TryPick(IView view, System.Drawing.Point mousePoint, BlockRef reference, Plane plane, out GeoPoint point, out GeoVector tangent)
        {
            point = GeoPoint.Origin;
            tangent = GeoVector.NullVector;
            if (view == null) return false;
            GeoPoint mouse = view.Projection.DrawingPlanePoint(mousePoint);
            double best = double.MaxValue;
            foreach (IGeoObject go in view.PickObjects(mousePoint, PickMode.normal))
            {
                if (ReferenceEquals(go, reference) || !(go is ICurve curve)) continue;
                double position = curve.PositionOf(mouse, plane);
                if (!double.IsFinite(position)) continue;
                position = Math.Max(0.0, Math.Min(1.0, position));
                GeoPoint onCurve = curve.PointAt(position);
                double distance = onCurve | mouse;
                GeoVector direction = curve.DirectionAt(position);
                if (distance >= best || direction.IsNullVector()) continue;
                best = distance;
                point = onCurve;
                tangent = direction.Normalized;
            }
            return best < double.MaxValue;
        }
    }
}
