using System;

namespace RalveLin.Actions
{
    public partial class Constr3DFaceRotate
    {
        /// <summary>
        /// Topmost feedback: an arc around the rotation axis through the face centre that can be
        /// dragged to change the angle.
        /// </summary>
        public class RotationGizmoFeedback : ITopmostFeedBack
        {
            private GeoPoint faceCenter, axisPoint;
            private GeoVector faceNormal, axisDirection;
            private double angle, faceSize;

            public event FeedBackChangedDelegate FeedBackChangedEvent;

            public bool Visible { get; private set; }

            /// <summary>The point of the axis nearest to the face centre.</summary>
            public GeoPoint Center
            {
                get
                {
                    double l2 = axisDirection * axisDirection;
                    if (l2 == 0.0) return faceCenter;
                    return axisPoint + (((faceCenter - axisPoint) * axisDirection) / l2) * axisDirection;
                }
            }

            public void Set(GeoPoint faceCenter, GeoVector faceNormal, GeoPoint axisPoint, GeoVector axisDirection, double angle, double faceSize)
            {
                this.faceCenter = faceCenter;
                this.faceNormal = faceNormal;
                this.axisPoint = axisPoint;
                this.axisDirection = axisDirection;
                this.angle = angle;
                this.faceSize = faceSize;
                Visible = true;
                FeedBackChangedEvent?.Invoke(this);
            }

            public void Hide()
            {
                if (!Visible) return;
                Visible = false;
                FeedBackChangedEvent?.Invoke(this);
            }

            /// <summary>A point of the arc on <paramref name="side"/> (+1/-1) at <paramref name="t"/> (0..1) of its sweep.</summary>
            /// <remarks>The arc starts at the face centre and turns about the axis, by 30° plus the current angle, towards the
            /// side's direction of rotation. With the face centre on the axis its radius is a quarter of the face size.</remarks>
            public GeoPoint ArcPoint(int side, double t)
            {
                GeoPoint center = Center;
                GeoVector radius = faceCenter - center;
                if (radius.Length < Precision.eps)
                {
                    GeoVector across = faceNormal.IsNullVector() || axisDirection.IsNullVector() ? GeoVector.NullVector : axisDirection ^ faceNormal;
                    if (across.IsNullVector()) return faceCenter;
                    radius = (Math.Max(faceSize, Precision.eps) * 0.25) * across.Normalized;
                }
                if (axisDirection.IsNullVector()) return center + radius;
                double sweep = Math.PI / 6.0 + Math.Abs(angle);
                return ModOp.Rotate(center, axisDirection, new SweepAngle(Math.Sign(side) * t * sweep)) * (center + radius);
            }

            public void PaintTo3D(IPaintTo3D paintTo3D)
            {
                if (!Visible) return;
                for (int side = -1; side <= 1; side += 2)
                {
                    GeoPoint[] arc = new GeoPoint[37];
                    for (int i = 0; i <= 36; i++) arc[i] = ArcPoint(side, i / 36.0);
                    paintTo3D.Polyline(arc);
                }
            }

            public BoundingCube GetExtent()
            {
                if (!Visible) return BoundingCube.EmptyBoundingCube;
                return new BoundingCube(faceCenter, Math.Max(faceSize, Precision.eps * 100.0));
            }
        }
    }
}
