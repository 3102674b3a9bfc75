using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The 2D curve in the parameter space of a surface of a 3D curve that lies on that surface:
    /// the (u,v) of the curve's points, kept inside the given domain on periodic surfaces.
    /// </summary>
    [Serializable]
    public class ProjectedCurve : GeneralCurve2D, ISerializable
    {
        private ICurve curve3D;
        private ISurface surface;
        private bool forward;
        private BoundingRect domain;
        private double precision;
        /// <summary>
        /// A small affine change of the (u,v) points, set when an end point is moved (Border.Connect closes gaps so).
        /// </summary>
        private ModOp2D? uvModification;

        public ProjectedCurve(ICurve curve3D, ISurface surface, bool forward, BoundingRect domain, double precision)
        {
            this.curve3D = curve3D;
            this.surface = surface;
            this.forward = forward;
            this.domain = domain;
            this.precision = precision;
        }

        /// <summary>
        /// The 3D curve in the direction of this 2D curve.
        /// </summary>
        public ICurve Curve3D
        {
            get
            {
                if (forward) return curve3D;
                ICurve res = curve3D.Clone();
                res.Reverse();
                return res;
            }
        }
        /// <summary>
        /// The 3D curve as given to the constructor.
        /// </summary>
        public ICurve Curve3DFromParams => curve3D;

        private double Position3D(double position) => forward ? position : 1.0 - position;
        public override GeoPoint2D PointAt(double position)
        {
            GeoPoint2D uv = surface.PositionOf(curve3D.PointAt(Position3D(position)));
            // at a pole u is undefined: the u of the curve just beside it
            foreach (double v in surface.GetVSingularities()) if (Math.Abs(uv.y - v) < 1e-6) uv.x = surface.PositionOf(curve3D.PointAt(Position3D(position < 0.5 ? position + 1e-3 : position - 1e-3))).x;
            if ((surface.IsUPeriodic && surface.UPeriod > 0.0) || (surface.IsVPeriodic && surface.VPeriod > 0.0))
            {   // the curve's middle is kept in the domain and every point near the middle: an end on the seam (of a half
                // circle on a cone) takes the side of its curve, and the 2D curve does not jump by a period
                GeoPoint2D middle = surface.PositionOf(curve3D.PointAt(0.5));
                if (!domain.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface, domain, ref middle);
                // the ends of a closed curve (a circle once round a cylinder) are half a period from the middle either
                // way: they take the side of the point just inside them
                GeoPoint2D inside = surface.PositionOf(curve3D.PointAt(Position3D(position < 0.5 ? position + 1e-3 : position - 1e-3)));
                SurfaceHelper.AdjustPeriodicStartPoint(surface, middle, ref inside);
                SurfaceHelper.AdjustPeriodicStartPoint(surface, inside, ref uv);
            }
            return uvModification.HasValue ? uvModification.Value * uv : uv;
        }
        public override GeoVector2D DirectionAt(double position)
        {
            // solve du·Su + dv·Sv = C' in the least squares sense
            GeoPoint2D uv = PointAt(position);
            surface.DerivationAt(uv, out GeoPoint _, out GeoVector su, out GeoVector sv);
            GeoVector c = curve3D.DirectionAt(Position3D(position));
            if (!forward) c = -c;
            double a11 = su * su, a12 = su * sv, a22 = sv * sv, b1 = su * c, b2 = sv * c;
            double det = a11 * a22 - a12 * a12;
            GeoVector2D res = new GeoVector2D((b1 * a22 - b2 * a12) / det, (a11 * b2 - a12 * b1) / det);
            return uvModification.HasValue ? uvModification.Value * res : res;
        }
        /// <summary>
        /// The same curve on <paramref name="reversed"/>, the surface after ReverseOrientation, which gave <paramref name="reverseModOp"/>.
        /// </summary>
        public ICurve2D OnReparameterizedSurface(ISurface reversed, ModOp2D reverseModOp)
        {
            BoundingRect d = domain.IsEmpty() ? domain : domain.GetModified(reverseModOp);
            return new ProjectedCurve(curve3D, reversed, forward, d, precision);
        }
        /// <summary>
        /// Binds the curve to <paramref name="surface"/>, which must have the same geometry as its surface.
        /// </summary>
        internal bool IxviToTryRebindSurface(ISurface surface)
        {
            if (surface == null) return false;
            if (ReferenceEquals(surface, this.surface)) return true;
            double tol = Math.Max(1e3 * Precision.eps, 1e-6 * curve3D.GetExtent().Size);
            for (int i = 0; i <= 8; ++i)
            {
                GeoPoint p = curve3D.PointAt(i / 8.0);
                if ((surface.PointAt(surface.PositionOf(p)) | p) > tol) return false;
            }
            GeoPoint2D s = surface.PositionOf(curve3D.PointAt(0.5));
            if (!domain.IsEmpty() && !Surfaces.InBounds(surface, domain, s, 1e-6)) domain = BoundingRect.EmptyBoundingRect; // the old domain does not fit the new surface
            this.surface = surface;
            return true;
        }
        /// <summary>
        /// The surface the (u,v) belong to.
        /// </summary>
        internal ISurface Surface => surface;
        /// <summary>
        /// False if the 2D curve runs against its 3D curve.
        /// </summary>
        internal bool IsForward => forward;
        /// <summary>
        /// An analytic 2D curve (line, circle ...) with the same points on <paramref name="surface"/>, if there is one.
        /// </summary>
        internal bool TryGetExactPCurveOnSurface(ISurface surface, BoundingRect domain, out ICurve2D exactPCurve)
        {
            exactPCurve = null;
            if (surface == null || curve3D == null) return false;
            double tol = Math.Max(1e3 * Precision.eps, 1e-7 * curve3D.GetExtent().Size);
            if (surface is PlaneSurface plane)
            {
                // lines and conics project exactly into the plane
                if (!(curve3D is Line) && !(curve3D is Ellipse)) return false;
                for (int i = 0; i <= 8; ++i) if (Math.Abs(plane.GetDistance(curve3D.PointAt(i / 8.0))) > tol) return false;
                exactPCurve = plane.GetProjectedCurve(curve3D, precision);
                if (exactPCurve != null && !forward) exactPCurve.Reverse();
                return exactPCurve != null;
            }
            // an iso-line whose (u,v) run linearly with the position: a 2D line
            ProjectedCurve onSurface = new ProjectedCurve(curve3D, surface, forward, domain, precision);
            GeoPoint2D a = onSurface.PointAt(0.0), b = onSurface.PointAt(1.0);
            SurfaceHelper.AdjustPeriodicStartPoint(surface, a, ref b);
            if ((a | b) < 1e-12) return false; // closed on the surface, a line can't say which way round
            for (int i = 1; i < 8; ++i)
            {
                double t = i / 8.0;
                GeoPoint2D expected = new GeoPoint2D(a.x + t * (b.x - a.x), a.y + t * (b.y - a.y));
                if ((surface.PointAt(expected) | onSurface.Curve3D.PointAt(t)) > tol) return false;
            }
            exactPCurve = new Line2D(a, b);
            return true;
        }

        public override ICurve2D Clone() => new ProjectedCurve(curve3D, surface, forward, domain, precision) { uvModification = uvModification };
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
            surface = o.surface;
            forward = o.forward;
            domain = o.domain;
            precision = o.precision;
        }
        public override void Reverse()
        {
            forward = !forward;
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            return new TransformedCurve2D(Clone(), m);
        }

        protected ProjectedCurve(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            curve3D = (ICurve)info.GetValue("Curve3D", typeof(ICurve));
            surface = (ISurface)info.GetValue("Surface", typeof(ISurface));
            forward = info.GetBoolean("Forward");
            domain = (BoundingRect)info.GetValue("Domain", typeof(BoundingRect));
            precision = info.GetDouble("Precision");
            // written only when set (a moved end point: a face's loop on a periodic surface keeps its period)
            foreach (SerializationEntry entry in info) if (entry.Name == "UVModification") uvModification = (ModOp2D)entry.Value;
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Curve3D", curve3D);
            info.AddValue("Surface", surface);
            info.AddValue("Forward", forward);
            info.AddValue("Domain", domain);
            info.AddValue("Precision", precision);
            if (uvModification.HasValue) info.AddValue("UVModification", uvModification.Value);
        }
    }
}
