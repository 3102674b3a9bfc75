using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Torus: Location + (MajorRadius + MinorRadius·cos(v))·(cos(u)·XAxis + sin(u)·YAxis) + MinorRadius·sin(v)·ZAxis,
    /// with unit axes; u and v periodic with 2π.
    /// </summary>
    [Serializable]
    public class ToroidalSurface : ISurfaceImpl, ISerializable, ISurfaceOfArcExtrusion
    {
        private GeoPoint location;
        private GeoVector xAxis;
        private GeoVector yAxis;
        private GeoVector zAxis;
        private double majorRadius;
        private double minorRadius;

        public ToroidalSurface(GeoPoint location, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis, double majorRadius, double minorRadius)
        {
            this.location = location;
            this.xAxis = xAxis.Normalized;
            this.yAxis = yAxis.Normalized;
            this.zAxis = zAxis.Normalized;
            this.majorRadius = majorRadius;
            this.minorRadius = minorRadius;
        }

        public GeoPoint Location => location;
        /// <summary>
        /// The axes scaled by the major radius (the system in which the torus has major radius 1, see ToUnit).
        /// </summary>
        public GeoVector XAxis => majorRadius * xAxis;
        public GeoVector YAxis => majorRadius * yAxis;
        public GeoVector ZAxis => majorRadius * zAxis;
        public GeoVector Axis => zAxis;
        public double MajorRadius => majorRadius;
        public double MinorRadius => minorRadius;
        // a fillet round an axis: the minor circle (v) moved about the axis (u)
        double ISurfaceOfArcExtrusion.Radius => minorRadius;
        bool ISurfaceOfArcExtrusion.ExtrusionDirectionIsV => false;
        /// <summary>
        /// Maps the torus into its own system where the major radius is 1 and the axis is the z-axis.
        /// </summary>
        public ModOp ToUnit => new ModOp(majorRadius * xAxis, majorRadius * yAxis, majorRadius * zAxis, location).GetInverse();

        private GeoVector Radial(double u) => Math.Cos(u) * xAxis + Math.Sin(u) * yAxis;
        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            return location + (majorRadius + minorRadius * Math.Cos(uv.y)) * Radial(uv.x) + minorRadius * Math.Sin(uv.y) * zAxis;
        }
        public override GeoVector UDirection(GeoPoint2D uv) => (majorRadius + minorRadius * Math.Cos(uv.y)) * (-Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis);
        public override GeoVector VDirection(GeoPoint2D uv) => minorRadius * (-Math.Sin(uv.y) * Radial(uv.x) + Math.Cos(uv.y) * zAxis);
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            GeoVector d = p - location;
            double u = Math.Atan2(d * yAxis, d * xAxis);
            if (u < 0.0) u += 2.0 * Math.PI;
            double rho = Math.Sqrt((d * xAxis) * (d * xAxis) + (d * yAxis) * (d * yAxis)) - majorRadius;
            double v = Math.Atan2((d * zAxis) / minorRadius, rho / minorRadius);
            if (v < 0.0) v += 2.0 * Math.PI;
            return new GeoPoint2D(u, v);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(location + majorRadius * Radial(u), minorRadius * Radial(u), minorRadius * zAxis, vmin, vmax - vmin);
            return e;
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            double r = majorRadius + minorRadius * Math.Cos(v);
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(location + minorRadius * Math.Sin(v) * zAxis, r * xAxis, r * yAxis, umin, umax - umin);
            return e;
        }
        public override ISurface Clone() => new ToroidalSurface(location, xAxis, yAxis, zAxis, majorRadius, minorRadius);
        public override void CopyData(ISurface copyFrom)
        {
            ToroidalSurface o = (ToroidalSurface)copyFrom;
            location = o.location;
            xAxis = o.xAxis;
            yAxis = o.yAxis;
            zAxis = o.zAxis;
            majorRadius = o.majorRadius;
            minorRadius = o.minorRadius;
        }
        public override void Modify(ModOp m)
        {
            double f = m.Factor;
            location = m * location;
            xAxis = (m * xAxis).Normalized;
            yAxis = (m * yAxis).Normalized;
            zAxis = (m * zAxis).Normalized;
            majorRadius *= f;
            minorRadius *= f;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (u,-v): the z axis flips and with it the normal
            zAxis = -zAxis;
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 0.0);
        }
        public override ISurface GetOffsetSurface(double offset)
        {
            // the normal points away from the tube's center circle for a right handed frame
            bool outward = (xAxis ^ yAxis) * zAxis > 0;
            return new ToroidalSurface(location, xAxis, yAxis, zAxis, majorRadius, minorRadius + (outward ? offset : -offset));
        }
        /// <summary>
        /// The offset torus; null if the tube collapses (minor radius not positive). The offset is the same for
        /// every part of the torus, so <paramref name="domain"/> does not change it.
        /// </summary>
        public ISurface GetOffsetSurface(double offset, BoundingRect domain)
        {
            ToroidalSurface res = (ToroidalSurface)GetOffsetSurface(offset);
            return res.minorRadius > Precision.eps ? res : null;
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = vmin = 0.0;
            umax = vmax = 2.0 * Math.PI;
        }
        public override bool IsUPeriodic => true;
        public override bool IsVPeriodic => true;
        public override double UPeriod => 2.0 * Math.PI;
        public override double VPeriod => 2.0 * Math.PI;

        protected ToroidalSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            xAxis = (GeoVector)info.GetValue("XAxis", typeof(GeoVector));
            yAxis = (GeoVector)info.GetValue("YAxis", typeof(GeoVector));
            zAxis = (GeoVector)info.GetValue("ZAxis", typeof(GeoVector));
            majorRadius = info.GetDouble("MajorRadius");
            minorRadius = info.GetDouble("MinorRadius");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Location", location);
            info.AddValue("XAxis", xAxis);
            info.AddValue("YAxis", yAxis);
            info.AddValue("ZAxis", zAxis);
            info.AddValue("MajorRadius", majorRadius);
            info.AddValue("MinorRadius", minorRadius);
        }
    }
}
