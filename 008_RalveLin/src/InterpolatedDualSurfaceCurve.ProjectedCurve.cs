using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class InterpolatedDualSurfaceCurve
    {
        /// <summary>
        /// The 2D curve of an InterpolatedDualSurfaceCurve on one of its two surfaces.
        /// </summary>
        [Serializable]
        public class ProjectedCurve : GeneralCurve2D, ISerializable
        {
            private InterpolatedDualSurfaceCurve curve3D;
            private bool onSurface1;

            public ProjectedCurve(InterpolatedDualSurfaceCurve curve3D, bool onSurface1)
            {
                this.curve3D = curve3D;
                this.onSurface1 = onSurface1;
            }

            public InterpolatedDualSurfaceCurve Curve3D => curve3D;
            /// <summary>
            /// True: the curve lies in the parameter space of Surface1, false: of Surface2.
            /// </summary>
            public bool IsOnSurface1 => onSurface1;
            private ISurface Surface => onSurface1 ? curve3D.surface1 : curve3D.surface2;
            public void SetCurve3d(InterpolatedDualSurfaceCurve curve3D)
            {
                this.curve3D = curve3D;
            }
            /// <summary>
            /// Binds the curve to <paramref name="surface"/>, which replaces its surface (same geometry); false if it does not fit.
            /// </summary>
            internal bool IxviToTryRebindActiveSurface(ISurface surface)
            {
                throw new NotImplementedException();
            }
            /// <summary>
            /// A B-spline with the same parametrisation as the 3D curve, within <paramref name="precision"/>.
            /// </summary>
            public BSpline2D ToSameParameterBSpline(double precision)
            {
                double tol = Math.Max(precision, Precision.eps * 1e-3);
                int n = Math.Max(4, 2 * (curve3D.basePoints.Length - 1));
                while (true)
                {
                    GeoPoint2D[] points = new GeoPoint2D[n + 1];
                    double[] parameters = new double[n + 1];
                    for (int i = 0; i <= n; ++i)
                    {
                        parameters[i] = (double)i / n;
                        points[i] = PointAt(parameters[i]);
                    }
                    BSpline2D res = new BSpline2D(points, parameters, 3);
                    // the spline must also meet the curve between the interpolated points
                    double maxError = 0.0;
                    for (int i = 0; i < n; ++i)
                    {
                        double pos = (i + 0.5) / n;
                        maxError = Math.Max(maxError, res.PointAt(pos) | PointAt(pos));
                    }
                    if (maxError <= tol || n >= 1024) return res;
                    n *= 2;
                }
            }
            internal BSpline2D FreezeForVolumeIntegration(double precision)
            {
                return ToSameParameterBSpline(precision);
            }
            internal ICurve2D FreezeSweptTraceForIntegration()
            {
                throw new NotImplementedException();
            }
            internal bool TrySphericalVolumePointDeriv(double position, out GeoPoint2D uv, out GeoVector2D derivative)
            {
                throw new NotImplementedException();
            }

            public override GeoPoint2D PointAt(double position)
            {
                return curve3D.UvAt(position, onSurface1);
            }
            public override GeoVector2D DirectionAt(double position)
            {
                const double h = 1e-6;
                double p0 = Math.Max(0.0, position - h), p1 = Math.Min(1.0, position + h);
                return (1.0 / (p1 - p0)) * (PointAt(p1) - PointAt(p0));
            }
            public override ICurve2D Clone() => new ProjectedCurve(curve3D, onSurface1);
            public override void Copy(ICurve2D toCopyFrom)
            {
                ProjectedCurve o = (ProjectedCurve)toCopyFrom;
                curve3D = o.curve3D;
                onSurface1 = o.onSurface1;
            }
            public override void Reverse()
            {
                throw new NotImplementedException();
            }
            public override ICurve2D GetModified(ModOp2D m)
            {
                return new TransformedCurve2D(Clone(), m);
            }

            protected ProjectedCurve(SerializationInfo info, StreamingContext context) : base(info, context)
            {
                curve3D = (InterpolatedDualSurfaceCurve)info.GetValue("Curve3D", typeof(InterpolatedDualSurfaceCurve));
                onSurface1 = info.GetBoolean("OnSurface1");
            }
            public override void GetObjectData(SerializationInfo info, StreamingContext context)
            {
                base.GetObjectData(info, context);
                info.AddValue("Curve3D", curve3D);
                info.AddValue("OnSurface1", onSurface1);
            }
        }
    }
}
