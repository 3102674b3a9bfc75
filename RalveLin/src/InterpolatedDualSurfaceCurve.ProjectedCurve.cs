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
            /// <summary>
            /// A small affine change of the (u,v) points, set when an end point is moved (Border.Connect closes gaps so).
            /// </summary>
            private ModOp2D? uvModification;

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
                if (surface == null) return false;
                if (ReferenceEquals(surface, Surface)) return true;
                InterpolatedDualSurfaceCurve rebound = (InterpolatedDualSurfaceCurve)curve3D.Clone();
                if (!rebound.RebindSurface(onSurface1, surface)) return false;
                curve3D = rebound;
                return true;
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
            /// <summary>
            /// A coarser B-spline of the trace (1e-6 of its extent) when the exact freeze did not succeed.
            /// </summary>
            internal ICurve2D FreezeSweptTraceForIntegration()
            {
                BoundingRect ext = new BoundingRect(PointAt(0.0), PointAt(0.5), PointAt(1.0));
                return ToSameParameterBSpline(Math.Max(Precision.eps, 1e-6 * ext.Size));
            }
            /// <summary>
            /// Point and exact derivative on a spherical surface; false on other surfaces.
            /// </summary>
            internal bool TrySphericalVolumePointDeriv(double position, out GeoPoint2D uv, out GeoVector2D derivative)
            {
                uv = GeoPoint2D.Origin;
                derivative = GeoVector2D.NullVector;
                if (!(Surface is SphericalSurface)) return false;
                return AnalyticDirection(position, out uv, out derivative);
            }
            /// <summary>
            /// The (u,v) at <paramref name="position"/> and its derivative from the 3D tangent and the surface derivatives.
            /// </summary>
            private bool AnalyticDirection(double position, out GeoPoint2D uv, out GeoVector2D derivative)
            {
                uv = PointAt(position);
                derivative = GeoVector2D.NullVector;
                Surface.DerivationAt(uv, out GeoPoint _, out GeoVector su, out GeoVector sv);
                GeoVector c = curve3D.DirectionAt(position);
                double a11 = su * su, a12 = su * sv, a22 = sv * sv, b1 = su * c, b2 = sv * c;
                double det = a11 * a22 - a12 * a12;
                if (Math.Abs(det) < 1e-300) return false; // at a pole
                derivative = new GeoVector2D((b1 * a22 - b2 * a12) / det, (a11 * b2 - a12 * b1) / det);
                return true;
            }

            public override GeoPoint2D PointAt(double position)
            {
                GeoPoint2D uv = curve3D.UvAt(position, onSurface1);
                return uvModification.HasValue ? uvModification.Value * uv : uv;
            }
            public override GeoVector2D DirectionAt(double position)
            {
                if (AnalyticDirection(position, out GeoPoint2D _, out GeoVector2D d)) return uvModification.HasValue ? uvModification.Value * d : d;
                const double h = 1e-6;
                double p0 = Math.Max(0.0, position - h), p1 = Math.Min(1.0, position + h);
                return (1.0 / (p1 - p0)) * (PointAt(p1) - PointAt(p0));
            }
            public override ICurve2D Clone() => new ProjectedCurve(curve3D, onSurface1) { uvModification = uvModification };
            public override void Copy(ICurve2D toCopyFrom)
            {
                // a moved end point comes as this curve, transformed (GeneralCurve2D.ChangeEndpoint)
                ModOp2D? modification = null;
                if (toCopyFrom is TransformedCurve2D transformed && transformed.OriginalCurve is ProjectedCurve original)
                {
                    modification = original.uvModification.HasValue ? transformed.Transform * original.uvModification.Value : transformed.Transform;
                    toCopyFrom = original;
                }
                ProjectedCurve o = (ProjectedCurve)toCopyFrom;
                uvModification = modification ?? o.uvModification;
                curve3D = o.curve3D;
                onSurface1 = o.onSurface1;
            }
            public override void Reverse()
            {
                // a reversed copy of the 3D curve, the curve may be shared by an edge
                InterpolatedDualSurfaceCurve reversed = (InterpolatedDualSurfaceCurve)curve3D.Clone();
                reversed.Reverse();
                curve3D = reversed;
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
