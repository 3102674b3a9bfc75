using System;

namespace RalveLin.GeoObject
{
    public partial class Face
    {
        /// <summary>
        /// Projection of a point onto a surface by Levenberg-Marquardt iteration, a fallback for the Newton projection.
        /// </summary>
        private static class BoxedSurfaceExtension
        {
            /// <summary>
            /// Starts at <paramref name="uv"/> and returns the found uv position and the squared distance to <paramref name="point"/>.
            /// </summary>
            internal static bool PositionOfLM(ISurface surface, GeoPoint point, ref GeoPoint2D uv, out double squaredDistance)
            {
                double lambda = 1e-3;
                surface.DerivationAt(uv, out GeoPoint location, out GeoVector du, out GeoVector dv);
                squaredDistance = (location - point) * (location - point);
                for (int i = 0; i < 100 && squaredDistance > 0.0; ++i)
                {
                    // normal equations of min |S(u,v) - point|², damped on the diagonal
                    GeoVector r = location - point;
                    double a11 = du * du, a12 = du * dv, a22 = dv * dv, b1 = -(du * r), b2 = -(dv * r);
                    double m11 = a11 * (1.0 + lambda), m22 = a22 * (1.0 + lambda), det = m11 * m22 - a12 * a12;
                    if (det == 0.0 || !double.IsFinite(det)) break;
                    GeoPoint2D next = new GeoPoint2D(uv.x + (b1 * m22 - b2 * a12) / det, uv.y + (m11 * b2 - a12 * b1) / det);
                    surface.DerivationAt(next, out GeoPoint nextLocation, out GeoVector nextDu, out GeoVector nextDv);
                    double nextDistance = (nextLocation - point) * (nextLocation - point);
                    if (nextDistance < squaredDistance)
                    {
                        bool converged = (next | uv) < 1e-14 * (1.0 + Math.Abs(uv.x) + Math.Abs(uv.y)) || squaredDistance - nextDistance < 1e-20;
                        uv = next; location = nextLocation; du = nextDu; dv = nextDv; squaredDistance = nextDistance;
                        lambda *= 0.1;
                        if (converged) break;
                    }
                    else
                    {
                        lambda *= 10.0;
                        if (lambda > 1e12) break;
                    }
                }
                return double.IsFinite(squaredDistance);
            }
        }
    }
}
