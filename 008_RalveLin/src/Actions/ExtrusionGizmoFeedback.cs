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

        public void PaintTo3D(IPaintTo3D paintTo3D)
        {
            throw new NotImplementedException();
        }

        public BoundingCube GetExtent()
        {
            if (!Visible) return BoundingCube.EmptyBoundingCube;
            return new BoundingCube(center, Math.Max(Math.Max(ArrowLength, FaceSize * 0.02), Precision.eps * 100.0));
        }
    }
}
