/*
 * Describes the surface at a signed distance from a base surface along its unit normal, sharing
 * the base surface's (u, v) parameters. Normals, position lookup, bounds and periodicity are
 * delegated to the base surface. Points add the offset to base points, and the u/v derivatives are
 * central differences of those points. Modify and ReverseOrientation change the base surface in
 * place, whereas Clone, CopyData and GetOffsetSurface work on clones of it.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The points at distance Offset from the base surface in direction of its normal, with the base surface's (u,v).
    /// </summary>
    [Serializable]
    public class OffsetSurface : ISurfaceImpl, ISerializable
    {
        /// <summary>
        /// The constructor keeps the given reference without copying, so later changes to that
        /// surface show here too.
        /// </summary>
        private ISurface baseSurface;
        /// <summary>
        /// Signed distance: negative values lie against the base normal.
        /// </summary>
        private double offset;

        public OffsetSurface(ISurface baseSurface, double offset, BoundingRect? domain = null)
        {
            this.baseSurface = baseSurface;
            this.offset = offset;
            // Without a domain, usedArea keeps the value the inherited field starts with.
            if (domain.HasValue) usedArea = domain.Value;
        }

        public ISurface BaseSurface => baseSurface;
        public double Offset => offset;

        /// <summary>
        /// The normal is normalized, so offset is a true distance whatever length GetNormal
        /// returns.
        /// </summary>
        public override GeoPoint PointAt(GeoPoint2D uv) => baseSurface.PointAt(uv) + offset * baseSurface.GetNormal(uv).Normalized;
        public override GeoVector GetNormal(GeoPoint2D uv) => baseSurface.GetNormal(uv);
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            // Central difference of the offset points, not of the base surface, because the offset
            // changes the derivatives on curved bases.
            const double h = 1e-6;
            return (1.0 / (2 * h)) * (PointAt(new GeoPoint2D(uv.x + h, uv.y)) - PointAt(new GeoPoint2D(uv.x - h, uv.y)));
        }
        public override GeoVector VDirection(GeoPoint2D uv)
        {
            const double h = 1e-6;
            return (1.0 / (2 * h)) * (PointAt(new GeoPoint2D(uv.x, uv.y + h)) - PointAt(new GeoPoint2D(uv.x, uv.y - h)));
        }
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            // the foot on the base surface has the same (u,v)
            return baseSurface.PositionOf(p);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            // The iso line is built as a straight line in (u, v) and mapped onto the surface by
            // the inherited Make3dCurve.
            return Make3dCurve(new Line2D(new GeoPoint2D(u, vmin), new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            return Make3dCurve(new Line2D(new GeoPoint2D(umin, v), new GeoPoint2D(umax, v)));
        }
        public override ISurface GetOffsetSurface(double offset)
        {
            // Offsets add up on the same base, e.g. this offset 2 with another 3 gives a surface
            // at 5 on a clone of the base, not an offset of an offset.
            return new OffsetSurface(baseSurface.Clone(), this.offset + offset, usedArea);
        }
        public override ISurface Clone() => new OffsetSurface(baseSurface.Clone(), offset, usedArea);
        public override void CopyData(ISurface copyFrom)
        {
            OffsetSurface o = (OffsetSurface)copyFrom;
            baseSurface = o.baseSurface.Clone();
            offset = o.offset;
            usedArea = o.usedArea;
        }
        public override void Modify(ModOp m)
        {
            baseSurface.Modify(m);
            // Factor scales the distance with the transformation, e.g. factor 2 turns offset 1
            // into 2.
            offset *= m.Factor;
        }
        public override ModOp2D ReverseOrientation()
        {
            // the base normal flips, so the offset side is kept by negating the distance
            offset = -offset;
            // The parameter mapping reported by the base surface is passed on unchanged, since
            // both surfaces share (u, v).
            return baseSurface.ReverseOrientation();
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            baseSurface.GetNaturalBounds(out umin, out umax, out vmin, out vmax);
        }
        public override bool IsUPeriodic => baseSurface.IsUPeriodic;
        public override bool IsVPeriodic => baseSurface.IsVPeriodic;
        public override double UPeriod => baseSurface.UPeriod;
        public override double VPeriod => baseSurface.VPeriod;

        protected OffsetSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // The base surface is restored through its own serialization; the keys match
            // GetObjectData.
            baseSurface = (ISurface)info.GetValue("BaseSurface", typeof(ISurface));
            offset = info.GetDouble("Offset");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("BaseSurface", baseSurface);
            info.AddValue("Offset", offset);
        }
    }
}
