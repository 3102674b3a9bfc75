/*
 * Models a surface swept by rotating a basis curve around an axis line: (u, v) is evaluated by
 * taking the curve point at v and rotating it by angle u around the axis through Location.
 * Derivatives, iso-curves and bounds all derive from that rotation, with u covering one full turn
 * and v the curve's 0..1 range. The surface owns its curve, which Modify and ReverseOrientation
 * change in place.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A curve rotated around an axis: the basis curve at position v, rotated by the angle u around
    /// the axis through Location. u is periodic with 2π.
    /// </summary>
    [Serializable]
    public class SurfaceOfRevolution : ISurfaceImpl, ISerializable
    {
        private ICurve basisCurve;
        private GeoPoint location;
        private GeoVector axis;

        public SurfaceOfRevolution(ICurve basisCurve, GeoPoint location, GeoVector axis)
        {
            this.basisCurve = basisCurve;
            this.location = location;
            this.axis = axis;
        }

        public ICurve BasisCurve => basisCurve;
        public GeoPoint Location => location;
        public GeoVector Axis => axis;

        private ModOp Rotation(double u) => ModOp.Rotate(location, axis, u);
        /// <summary>
        /// The curve is evaluated first and then rotated, so u = 0 reproduces the unrotated basis
        /// curve.
        /// </summary>
        public override GeoPoint PointAt(GeoPoint2D uv) => Rotation(uv.x) * basisCurve.PointAt(uv.y);
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            GeoPoint p = PointAt(uv);
            return axis.Normalized ^ (p - location);
        }
        public override GeoVector VDirection(GeoPoint2D uv) => Rotation(uv.x) * basisCurve.DirectionAt(uv.y);
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            ICurve res = basisCurve.CloneModified(Rotation(u));
            // A 0..1 range is the whole curve, so trimming is skipped in that case.
            if (vmin != 0.0 || vmax != 1.0) res.Trim(vmin, vmax);
            return res;
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            GeoPoint p = basisCurve.PointAt(v);
            GeoVector a = axis.Normalized;
            // Projects p onto the axis line to get the circle centre, e.g. Location (0,0,0), axis
            // (0,0,2), p (3,0,5) gives a = (0,0,1), center (0,0,5) and radius vector x = (3,0,0).
            GeoPoint center = location + ((p - location) * a) * a;
            GeoVector x = p - center;
            Ellipse e = Ellipse.Construct();
            // The arc starts at angle umin and sweeps umax − umin.
            e.SetEllipseArcCenterAxis(center, x, a ^ x, umin, umax - umin);
            return e;
        }
        /// <summary>
        /// The curve is cloned because Modify and ReverseOrientation mutate it, which would
        /// otherwise also change the source surface.
        /// </summary>
        public override ISurface Clone() => new SurfaceOfRevolution(basisCurve.Clone(), location, axis);
        public override void CopyData(ISurface copyFrom)
        {
            SurfaceOfRevolution o = (SurfaceOfRevolution)copyFrom;
            basisCurve = o.basisCurve.Clone();
            location = o.location;
            axis = o.axis;
        }
        public override void Modify(ModOp m)
        {
            basisCurve.Modify(m);
            location = m * location;
            axis = m * axis;
        }
        public override ModOp2D ReverseOrientation()
        {
            // reverse the basis curve: v -> 1-v
            basisCurve.Reverse();
            // u stays unchanged since reversing the curve does not change the rotation sense.
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 1.0);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = 0.0;
            umax = 2.0 * Math.PI;
            vmin = 0.0;
            vmax = 1.0;
        }
        public override bool IsUPeriodic => true;
        public override double UPeriod => 2.0 * Math.PI;

        protected SurfaceOfRevolution(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // The keys must match those written in GetObjectData.
            basisCurve = (ICurve)info.GetValue("BasisCurve", typeof(ICurve));
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            axis = (GeoVector)info.GetValue("Axis", typeof(GeoVector));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("BasisCurve", basisCurve);
            info.AddValue("Location", location);
            info.AddValue("Axis", axis);
        }
    }
}
