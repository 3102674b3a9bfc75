using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Surface made by moving a curve (ToSweep) along another curve (Along): the point (u,v) is the
    /// point at position u of the swept curve, carried by the moving frame of the along curve from
    /// position 0 to position v. The frame keeps a fixed normal if one is given (or the along curve is
    /// planar), otherwise it is parallel transported (rotation minimizing).
    /// </summary>
    [Serializable]
    public class GeneralSweptCurve : ISurfaceImpl, ISerializable
    {
        private ICurve toSweep;
        private ICurve along;
        private GeoVector normal;
        private bool useParallelTransport;
        private double vmin = 0.0;
        private double vmax = 1.0;
        [NonSerialized] private ModOp[] frames; // transported frames at positions i/(frames.Length-1)

        public GeneralSweptCurve(ICurve toSweep, ICurve along, GeoVector normal)
        {
            ResetSweepDefinition(toSweep, along, false);
            this.normal = normal;
        }
        public GeneralSweptCurve(ICurve toSweep, ICurve along, bool useParallelTransport)
        {
            ResetSweepDefinition(toSweep, along, useParallelTransport);
        }
        public GeneralSweptCurve(ICurve toSweep, ICurve along)
            : this(toSweep, along, false)
        {
        }

        public ICurve SweepCurve => toSweep;
        public ICurve AlongCurve => along;
        /// <summary>
        /// Derived surfaces that set up their sweep later return true: no frame is computed on construction.
        /// </summary>
        protected virtual bool DeferSweepFrame => false;

        /// <summary>
        /// Sets the swept and the along curve anew.
        /// </summary>
        protected void ResetSweepDefinition(ICurve toSweep, ICurve along, bool useParallelTransport)
        {
            this.toSweep = toSweep;
            this.along = along;
            this.useParallelTransport = useParallelTransport;
            normal = GeoVector.Invalid;
            RebuildDerivedData();
        }
        /// <summary>
        /// Drops the cached frames after a change of the definition.
        /// </summary>
        protected void RebuildDerivedData()
        {
            InvalidateSecondaryData();
        }
        protected virtual void InvalidateSecondaryData()
        {
            frames = null;
        }
        /// <summary>
        /// The normal of the plane of a planar curve; false if the curve is not (reliably) planar.
        /// </summary>
        public static bool TryGetReliablePlanarNormal(ICurve curve, out GeoVector normal)
        {
            normal = GeoVector.NullVector;
            if (curve == null || curve.GetPlanarState() != PlanarState.Planar) return false;
            normal = curve.GetPlane().Normal;
            return !normal.IsNullVector();
        }
        private static ModOp Frame(GeoPoint location, GeoVector tangent, GeoVector normal)
        {
            GeoVector z = tangent.Normalized;
            GeoVector x = (normal ^ z).Normalized;
            GeoVector y = z ^ x;
            return new ModOp(x, y, z, location);
        }
        private ModOp FrameAt(double v)
        {
            GeoVector fixedNormal = normal;
            if ((!fixedNormal.IsValid() || fixedNormal.IsNullVector()) && !useParallelTransport) TryGetReliablePlanarNormal(along, out fixedNormal);
            if (fixedNormal.IsValid() && !fixedNormal.IsNullVector()) return Frame(along.PointAt(v), along.DirectionAt(v), fixedNormal);
            if (frames == null)
            {
                // parallel transport by double reflection
                const int n = 128;
                frames = new ModOp[n + 1];
                GeoVector t0 = along.DirectionAt(0.0).Normalized;
                // any start vector perpendicular to the tangent
                GeoVector r0 = (Math.Abs(t0.x) < 0.9 ? GeoVector.XAxis : GeoVector.YAxis) ^ t0;
                r0 = r0.Normalized;
                GeoPoint x0 = along.PointAt(0.0);
                frames[0] = Frame(x0, t0, r0 ^ t0);
                for (int i = 1; i <= n; ++i)
                {
                    GeoPoint x1 = along.PointAt((double)i / n);
                    GeoVector t1 = along.DirectionAt((double)i / n).Normalized;
                    GeoVector v1 = x1 - x0;
                    double c1 = v1 * v1;
                    GeoVector rl = c1 == 0.0 ? r0 : r0 - (2.0 / c1) * (v1 * r0) * v1;
                    GeoVector tl = c1 == 0.0 ? t0 : t0 - (2.0 / c1) * (v1 * t0) * v1;
                    GeoVector v2 = t1 - tl;
                    double c2 = v2 * v2;
                    GeoVector r1 = c2 == 0.0 ? rl : rl - (2.0 / c2) * (v2 * rl) * v2;
                    frames[i] = Frame(x1, t1, r1 ^ t1);
                    x0 = x1; t0 = t1; r0 = r1;
                }
            }
            int k = Math.Max(0, Math.Min(frames.Length - 1, (int)Math.Round(v * (frames.Length - 1))));
            // the frame's origin and tangent exactly at v, the rotation about the tangent from the nearest station
            ModOp f = frames[k];
            GeoVector xAxis = f * GeoVector.XAxis;
            return Frame(along.PointAt(v), along.DirectionAt(v), along.DirectionAt(v) ^ xAxis);
        }
        /// <summary>
        /// The movement of the swept curve from the start of the along curve to position <paramref name="v"/>.
        /// </summary>
        public ModOp GetSweepTransformation(double v)
        {
            return FrameAt(v) * FrameAt(vmin).GetInverse();
        }

        public override GeoPoint PointAt(GeoPoint2D uv) => GetSweepTransformation(uv.y) * toSweep.PointAt(uv.x);
        public override GeoVector UDirection(GeoPoint2D uv) => GetSweepTransformation(uv.y) * toSweep.DirectionAt(uv.x);
        public override GeoVector VDirection(GeoPoint2D uv)
        {
            const double h = 1e-6;
            return (1.0 / (2 * h)) * (PointAt(new GeoPoint2D(uv.x, uv.y + h)) - PointAt(new GeoPoint2D(uv.x, uv.y - h)));
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            return Make3dCurve(new Line2D(new GeoPoint2D(u, vmin), new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            ICurve res = toSweep.CloneModified(GetSweepTransformation(v));
            if (umin != 0.0 || umax != 1.0) res.Trim(umin, umax);
            return res;
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = 0.0;
            umax = 1.0;
            vmin = this.vmin;
            vmax = this.vmax;
        }
        public override ISurface Clone()
        {
            GeneralSweptCurve res = new GeneralSweptCurve(toSweep.Clone(), along.Clone(), useParallelTransport);
            res.normal = normal;
            res.vmin = vmin;
            res.vmax = vmax;
            return res;
        }
        public override void CopyData(ISurface copyFrom)
        {
            GeneralSweptCurve o = (GeneralSweptCurve)copyFrom;
            ResetSweepDefinition(o.toSweep.Clone(), o.along.Clone(), o.useParallelTransport);
            normal = o.normal;
            vmin = o.vmin;
            vmax = o.vmax;
        }
        public override void Modify(ModOp m)
        {
            toSweep.Modify(m);
            along.Modify(m);
            if (normal.IsValid()) normal = m * normal;
            RebuildDerivedData();
        }
        public override ModOp2D ReverseOrientation()
        {
            // reverse the swept curve: u -> 1-u
            toSweep.Reverse();
            RebuildDerivedData();
            return new ModOp2D(-1.0, 0.0, 1.0, 0.0, 1.0, 0.0);
        }

        protected GeneralSweptCurve(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            toSweep = (ICurve)info.GetValue("ToSweep", typeof(ICurve));
            along = (ICurve)info.GetValue("Along", typeof(ICurve));
            normal = (GeoVector)info.GetValue("Normal", typeof(GeoVector));
            vmin = info.GetDouble("Vmin");
            vmax = info.GetDouble("Vmax");
            useParallelTransport = info.GetBoolean("UseParallelTransport");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("ToSweep", toSweep, toSweep.GetType());
            info.AddValue("Along", along, along.GetType());
            info.AddValue("Normal", normal, typeof(GeoVector));
            info.AddValue("Vmin", vmin);
            info.AddValue("Vmax", vmax);
            info.AddValue("UseParallelTransport", useParallelTransport);
        }
    }
}
