/*
 * Evaluates the curve (x, sin x) over an interval of x and maps each point and direction through a
 * stored 2D transformation. Position 0..1 maps linearly to x = ustart + Position * udiff, which
 * PointAt, DirectionAt and Reverse all rely on.
 */
using RalveLin.Curve2D;
using System;

namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// The sine curve (x, sin x) for x from <c>ustart</c> to <c>ustart + udiff</c>, placed by a 2d
        /// transformation (the uv curve of a mitered pipe cut on the pipe's cylinder).
        /// </summary>
        [Serializable]
        private sealed class SineCurve2D : GeneralCurve2D
        {
            private double ustart;
            private double udiff;
            private ModOp2D transform;

            public SineCurve2D(double ustart, double udiff, ModOp2D transform)
            {
                this.ustart = ustart;
                this.udiff = udiff;
                this.transform = transform;
            }
            public override GeoPoint2D PointAt(double Position)
            {
                // Example: ustart = 0, udiff = π, Position 0.5 gives x = π/2, the point (π/2, 1)
                // before the transform.
                double x = ustart + Position * udiff;
                return transform * new GeoPoint2D(x, Math.Sin(x));
            }
            public override GeoVector2D DirectionAt(double Position)
            {
                double x = ustart + Position * udiff;
                // Derivative with respect to Position, so both components scale by udiff: (udiff,
                // udiff cos x).
                return transform * new GeoVector2D(udiff, udiff * Math.Cos(x));
            }
            public override ICurve2D Clone()
            {
                return new SineCurve2D(ustart, udiff, transform);
            }
            public override void Copy(ICurve2D toCopyFrom)
            {
                SineCurve2D other = (SineCurve2D)toCopyFrom;
                ustart = other.ustart;
                udiff = other.udiff;
                transform = other.transform;
            }
            public override void Reverse()
            {
                // Moves the start to the old end: ustart 0 and udiff π become π and −π.
                ustart += udiff;
                udiff = -udiff;
            }
            public override ICurve2D GetModified(ModOp2D m)
            {
                // The new transform is applied after the stored one.
                return new SineCurve2D(ustart, udiff, m * transform);
            }
        }
    }
}
