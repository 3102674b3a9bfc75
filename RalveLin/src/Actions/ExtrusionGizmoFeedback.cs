using System;

namespace RalveLin.Actions
{
    /// <summary>
    /// Topmost feedback of the offset/extrude actions: a double arrow on a face that can be
    /// dragged; its size stays fixed in pixels.
    /// </summary>
    public class ExtrusionGizmoFeedback : ITopmostFeedBack
    {
        private GeoPoint center;
        private GeoVector direction;
        private Projection projection;

        public event FeedBackChangedDelegate FeedBackChangedEvent;

        public bool Visible { get; private set; }
        public GeoPoint Center => center;
        /// <summary>Size of the face the gizmo sits on.</summary>
        public double FaceSize { get; private set; }
        /// <summary>Length of the arrows in world units (from the last paint).</summary>
        public double ArrowLength { get; private set; }

        /// <summary>Shows the gizmo at <paramref name="center"/>, pointing along <paramref name="normal"/>.</summary>
        public void Set(GeoPoint center, GeoVector normal, double faceSize, Projection projection)
        {
            this.center = center;
            direction = normal;
            FaceSize = faceSize;
            this.projection = projection;
            Visible = true;
            FeedBackChangedEvent?.Invoke(this);
        }

        public void Hide()
        {
            if (!Visible) return;
            Visible = false;
            FeedBackChangedEvent?.Invoke(this);
        }

        /// <summary>Arrow length towards <paramref name="sign"/> (+1 outward, -1 inward).</summary>
        public double ArrowLengthFor(int sign)
        {
            return ArrowLength;
        }

        /// <summary>The tip of the arrow towards <paramref name="sign"/>.</summary>
        public GeoPoint ArrowEnd(int sign)
        {
            return center + (sign * ArrowLengthFor(sign)) * direction.Normalized;
        }

        /// <summary>Size of the arrows on the screen, in pixels.</summary>
        private const double ArrowPixels = 60.0;

        /// <summary>Paints both arrows, each <see cref="ArrowPixels"/> long with a head; remembers their world length.</summary>
        public void PaintTo3D(IPaintTo3D paintTo3D)
        {
            if (!Visible || direction.IsNullVector()) return;
            double pixel = paintTo3D.PixelToWorld > 0.0 ? paintTo3D.PixelToWorld : (projection != null ? projection.DeviceToWorldFactor : FaceSize * 0.004);
            ArrowLength = ArrowPixels * pixel;
            GeoVector axis = direction.Normalized;
            GeoVector side = projection != null ? projection.Direction ^ axis : GeoVector.NullVector;
            if (side.IsNullVector() || side.Length < Precision.eps) side = axis ^ (Math.Abs(axis.x) < 0.9 ? GeoVector.XAxis : GeoVector.YAxis);
            side = side.Normalized;
            for (int sign = -1; sign <= 1; sign += 2)
            {
                GeoPoint tip = ArrowEnd(sign);
                GeoPoint headBase = tip - (sign * ArrowLength * 0.2) * axis;
                paintTo3D.Polyline(center, tip);
                paintTo3D.Polyline(headBase + (ArrowLength * 0.08) * side, tip, headBase - (ArrowLength * 0.08) * side);
            }
        }

        public BoundingCube GetExtent()
        {
            if (!Visible) return BoundingCube.EmptyBoundingCube;
            return new BoundingCube(center, Math.Max(Math.Max(ArrowLength, FaceSize * 0.02), Precision.eps * 100.0));
        }
    }
}
