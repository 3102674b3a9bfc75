using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Circular cone with apex Location: Location + v·(ZAxis + tan(OpeningAngle)·(cos(u)·XAxis + sin(u)·YAxis)),
    /// with unit axes inside (the XAxis and YAxis properties give them scaled), v measured from <c>vOffset</c>. u is periodic with 2π.
    /// </summary>
    [Serializable]
    public class ConicalSurface : ISurfaceImpl, ISerializable
    {
        private GeoPoint location;
        private GeoVector xAxis;
        private GeoVector yAxis;
        private GeoVector zAxis;
        private double openingAngle;
        private double vOffset;

        public ConicalSurface(GeoPoint apex, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis, double openingAngle, double vOffset)
        {
            location = apex;
            this.xAxis = xAxis.Normalized;
            this.yAxis = yAxis.Normalized;
            this.zAxis = zAxis.Normalized;
            this.openingAngle = openingAngle;
            this.vOffset = vOffset;
        }

        public GeoPoint Location => location;
        /// <summary>
        /// The radial axes scaled by tan(OpeningAngle), so that a point is Location + v·(cos(u)·XAxis + sin(u)·YAxis + ZAxis),
        /// the frame that the volume formulas of Shell use.
        /// </summary>
        public GeoVector XAxis => Math.Tan(openingAngle) * xAxis;
        public GeoVector YAxis => Math.Tan(openingAngle) * yAxis;
        public GeoVector ZAxis => zAxis;
        public GeoVector Axis => zAxis;
        /// <summary>
        /// Half of the opening angle: the angle between axis and surface lines.
        /// </summary>
        public Angle OpeningAngle => new Angle(openingAngle);

        private GeoVector Radial(double u) => Math.Cos(u) * xAxis + Math.Sin(u) * yAxis;
        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            double v = uv.y + vOffset;
            return location + v * (zAxis + Math.Tan(openingAngle) * Radial(uv.x));
        }
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            double v = uv.y + vOffset;
            return (v * Math.Tan(openingAngle)) * (-Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis);
        }
        public override GeoVector VDirection(GeoPoint2D uv) => zAxis + Math.Tan(openingAngle) * Radial(uv.x);
        public override GeoVector GetNormal(GeoPoint2D uv)
        {
            // UDirection × VDirection, but also defined at the apex (v = 0)
            GeoVector du = -Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis;
            GeoVector n = du ^ VDirection(uv);
            return (uv.y + vOffset) * Math.Tan(openingAngle) < 0 ? -n : n;
        }
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            GeoVector d = p - location;
            double z = d * zAxis;
            double u = Math.Atan2(d * yAxis, d * xAxis);
            // nearest point on the surface line of angle u
            GeoVector line = VDirection(new GeoPoint2D(u, 0.0));
            double v = (d * line) / (line * line);
            return new GeoPoint2D(u, v - vOffset);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            return Line.MakeLine(PointAt(new GeoPoint2D(u, vmin)), PointAt(new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            double r = (v + vOffset) * Math.Tan(openingAngle);
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(location + (v + vOffset) * zAxis, r * xAxis, r * yAxis, umin, umax - umin);
            return e;
        }
        public override ISurface Clone() => new ConicalSurface(location, xAxis, yAxis, zAxis, openingAngle, vOffset);
        public override void CopyData(ISurface copyFrom)
        {
            ConicalSurface o = (ConicalSurface)copyFrom;
            location = o.location;
            xAxis = o.xAxis;
            yAxis = o.yAxis;
            zAxis = o.zAxis;
            openingAngle = o.openingAngle;
            vOffset = o.vOffset;
        }
        public override void Modify(ModOp m)
        {
            location = m * location;
            xAxis = (m * xAxis).Normalized;
            yAxis = (m * yAxis).Normalized;
            zAxis = (m * zAxis).Normalized;
            vOffset *= m.Factor;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (-u,v): the y axis flips and with it the normal
            yAxis = -yAxis;
            return new ModOp2D(-1.0, 0.0, 0.0, 0.0, 1.0, 0.0);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = 0.0;
            umax = 2.0 * Math.PI;
            vmin = double.NegativeInfinity;
            vmax = double.PositiveInfinity;
        }
        public override bool IsUPeriodic => true;
        public override double UPeriod => 2.0 * Math.PI;

        protected ConicalSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            xAxis = (GeoVector)info.GetValue("XAxis", typeof(GeoVector));
            yAxis = (GeoVector)info.GetValue("YAxis", typeof(GeoVector));
            zAxis = (GeoVector)info.GetValue("ZAxis", typeof(GeoVector));
            openingAngle = info.GetDouble("OpeningAngle");
            vOffset = info.GetDouble("VOffset");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Location", location);
            info.AddValue("XAxis", xAxis);
            info.AddValue("YAxis", yAxis);
            info.AddValue("ZAxis", zAxis);
            info.AddValue("OpeningAngle", openingAngle);
            info.AddValue("VOffset", vOffset);
        }
    }
}
