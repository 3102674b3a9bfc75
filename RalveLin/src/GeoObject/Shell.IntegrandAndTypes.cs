using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.Attribute;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        private sealed partial class NurbsFaceVolumeIntegration
        {
            internal double EvaluateIntegrand(GeoPoint2D uv)
            {
                // Once any evaluation or subdivision has failed, every later call yields NaN, so a
                // failed patch cannot silently produce a partial volume.
                if (!converged || !double.IsFinite(uv.x) || !double.IsFinite(uv.y)) return double.NaN;
                double result = 0.0;
                // Integrates the inner direction piecewise between consecutive breaks, stopping at
                // uv.x, so each Gauss piece stays inside one smooth span of the surface.
                for (int i = 0; i + 1 < breaks.Length && breaks[i] < uv.x; i++)
                {
                    double num = Math.Min(uv.x, breaks[i + 1]);
                    // Half-width and midpoint map the nodes from [-1, 1] onto [breaks[i], num];
                    // e.g. breaks 0.2..0.6 gives num2 = 0.2, num3 = 0.4.
                    double num2 = (num - breaks[i]) / 2.0;
                    double num3 = (num + breaks[i]) / 2.0;
                    // Skips empty or reversed pieces, which occur when uv.x equals a break.
                    if (!(num2 <= 0.0))
                    {
                        for (int j = 0; j < nodes.Length; j++)
                        {
                            // Shared budget across all integrand calls on this instance; past
                            // 2,000,000 surface evaluations the whole computation is marked as not
                            // converged instead of running on.
                            if (++evaluations > 2000000)
                            {
                                converged = false;
                                return double.NaN;
                            }
                            surface.DerivationAt(swapAxes ? new GeoPoint2D(uv.y, num3 + num2 * nodes[j]) : new GeoPoint2D(num3 + num2 * nodes[j], uv.y), out var location, out var firstUDerivation, out var firstVDerivation);
                            // Position dotted with the surface normal (cross product of the
                            // partial derivatives), divided by 3, is the divergence-theorem volume
                            // integrand; swapping axes flips the orientation, hence -3.
                            result += (location - GeoPoint.Origin) * (firstUDerivation ^ firstVDerivation) * weights[j] * num2 / (swapAxes ? -3 : 3);
                        }
                    }
                }

                return result;
            }

            internal double IntegrateCurve(ICurve2D curve)
            {
                if (curve is Path2D path2D)
                {
                    // A path contributes the sum of its sub-curves, each split and refined on its
                    // own.
                    return path2D.SubCurves.Sum(IntegrateCurve);
                }

                // Splitting points are kept in normalized curve parameter [0, 1]; the set removes
                // duplicates and keeps them ordered.
                SortedSet<double> sortedSet = new SortedSet<double> { 0.0, 1.0 };
                if (curve is BSpline2D bSpline2D && bSpline2D.EndParam != bSpline2D.StartParam)
                {
                    double[] knots = bSpline2D.Knots;
                    foreach (double num in knots)
                    {
                        // Knots are mapped onto [0, 1] so they can serve as split points; ends are
                        // excluded because 0 and 1 are already present.
                        double item = (num - bSpline2D.StartParam) / (bSpline2D.EndParam - bSpline2D.StartParam);
                        if (item > 0.0 && item < 1.0)
                        {
                            sortedSet.Add(item);
                        }
                    }
                }

                // Places where the curve crosses a surface knot line of the outer direction are
                // added as splits, so no interval straddles a kink in the integrand.
                double[] array = (swapAxes ? surface.UKnots : surface.VKnots).Distinct().ToArray();
                foreach (double num2 in array)
                {
                    if (!(num2 <= bounds.Bottom) && !(num2 >= bounds.Top))
                    {
                        // The crossing line is extended by a full width on each side so it spans
                        // the bounds whatever the curve's extent.
                        GeoPoint2DWithParameter[] array2 = curve.Intersect(new Line2D(new GeoPoint2D(bounds.Left - bounds.Width, num2), new GeoPoint2D(bounds.Right + bounds.Width, num2)));
                        for (int j = 0; j < array2.Length; j++)
                        {
                            GeoPoint2DWithParameter geoPoint2DWithParameter = array2[j];
                            if (geoPoint2DWithParameter.par1 > 0.0 && geoPoint2DWithParameter.par1 < 1.0)
                            {
                                sortedSet.Add(geoPoint2DWithParameter.par1);
                            }
                        }
                    }
                }

                double[] segments = sortedSet.ToArray();
                double sum = 0.0;
                double totalError = 0.0;
                PriorityQueue<(double a, double b, double value, double error, int depth), double> pending = new PriorityQueue<(double, double, double, double, int), double>();

                bool enqueue(double a, double b, int depth)
                {
                    if (!converged || !IxviToTryGaussKronrodParametricVolume(curve, EvaluateIntegrand, a, b, out var integral, out var errorEstimate))
                    {
                        converged = false;
                        return false;
                    }

                    sum += integral;
                    totalError += errorEstimate;
                    // Negated priority makes the queue hand out the interval with the largest
                    // error first.
                    pending.Enqueue((a, b, integral, errorEstimate, depth), -errorEstimate);
                    return true;
                }

                for (int j = 0; j + 1 < segments.Length; j++)
                {
                    if (!enqueue(segments[j], segments[j + 1], 0)) return double.NaN;
                }

                // Mixed tolerance: relative for large volumes, absolute near zero, e.g. sum 5
                // needs total error below 6e-11.
                while (totalError > 1e-11 * (1.0 + Math.Abs(sum)))
                {
                    var item = pending.Dequeue();
                    double mid = 0.5 * (item.a + item.b);
                    // Depth 40 or an interval that can no longer be halved in double precision
                    // means the error will not settle, so the curve gives up with NaN.
                    if (item.depth >= 40 || mid == item.a || mid == item.b)
                    {
                        converged = false;
                        return double.NaN;
                    }

                    sum -= item.value;
                    totalError -= item.error;
                    // Clamped because repeated floating-point subtraction can leave a tiny
                    // negative residue.
                    totalError = Math.Max(0.0, totalError);
                    if (!enqueue(item.a, mid, item.depth + 1) || !enqueue(mid, item.b, item.depth + 1))
                    {
                        return double.NaN;
                    }
                }

                return sum;
            }

        }

        [Flags]
        public enum ShellFlags
        {
            NonPeriodicFaces = 1,
            FacesCombined = 2,
            EdgesCombined = 4
        }
        /// <summary>
        /// Defines special positions at which shells are to be found if there are more than a single
        /// same shell available
        /// </summary>
        public enum FindSameFormSearchMode
        {
            /// <summary>
            /// Search for the minima/maxima in x, y or z direction
            /// </summary>
            searchX,
            /// <summary>
            /// Search for the minima/maxima in x, y or z direction
            /// </summary>
            searchY,
            /// <summary>
            /// Search for the minima/maxima in x, y or z direction
            /// </summary>
            searchZ,
            /// <summary>
            /// Search for the minima/maxima in x, y or z direction. If there are more solutions the
            /// first one is returned
            /// </summary>
            searchAny
        }

        /// <summary>
        /// Delegate for a method of your own to influence the way the shell is drawn.
        /// </summary>
        /// <param name="toPaint">The shell to be painted.</param>
        /// <param name="paintTo3D">the surface to draw to.</param>
        /// <returns>Return value <c>true</c>: PaintTo3D supplied by you has been used. Return value <c>false</c>: use standard
        /// PaintTo3D implemented in RalveLin.</returns>
        public delegate bool PaintTo3DDelegate(Shell toPaint, IPaintTo3D paintTo3D);

        /// <summary>
        /// Delegate for a method that is called with a newly constructed Shell.
        /// </summary>
        /// <param name="justConstructed">The newly constructed shell</param>
        public delegate void ConstructedDelegate(Shell justConstructed);

        /// <summary>
        /// Delegate for methods that construct and return a shell.
        /// This is different to <see cref="ConstructedDelegate"/>.
        /// </summary>
        /// <returns></returns>
        public delegate Shell ConstructionDelegate();


    }
}
