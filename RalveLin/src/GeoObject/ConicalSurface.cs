using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Circular cone with apex Location: Location + v·(cos(a)·ZAxis + sin(a)·(cos(u)·XAxis + sin(u)·YAxis)), a the half angle
    /// (the constructor's openingAngle), with unit axes inside (the XAxis, YAxis and ZAxis properties give them scaled): v is
    /// the distance from the apex along a surface line, measured from <c>vOffset</c>. u is periodic with 2π.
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
        /// The radial axes scaled by the sine and the axis by the cosine of the half angle, so that a point is
        /// Location + v·(cos(u)·XAxis + sin(u)·YAxis + ZAxis), the frame that the volume formulas of Shell use.
        /// </summary>
        public GeoVector XAxis => Math.Sin(openingAngle) * xAxis;
        public GeoVector YAxis => Math.Sin(openingAngle) * yAxis;
        public GeoVector ZAxis => Math.Cos(openingAngle) * zAxis;
        public GeoVector Axis => zAxis;
        /// <summary>
        /// The full opening angle at the apex, twice the half angle between axis and surface lines that the
        /// constructor takes (a 118° drill tip is made with 59° and reports 118°).
        /// </summary>
        public Angle OpeningAngle => new Angle(2.0 * openingAngle);

        private GeoVector Radial(double u) => Math.Cos(u) * xAxis + Math.Sin(u) * yAxis;
        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            double v = uv.y + vOffset;
            return location + v * VDirection(uv);
        }
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            double v = uv.y + vOffset;
            return (v * Math.Sin(openingAngle)) * (-Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis);
        }
        public override GeoVector VDirection(GeoPoint2D uv) => Math.Cos(openingAngle) * zAxis + Math.Sin(openingAngle) * Radial(uv.x);
        public override GeoVector GetNormal(GeoPoint2D uv)
        {
            // UDirection × VDirection, but also defined at the apex (v = 0)
            GeoVector du = -Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis;
            GeoVector n = du ^ VDirection(uv);
            return (uv.y + vOffset) * Math.Sin(openingAngle) < 0 ? -n : n;
        }
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            GeoVector d = p - location;
            double z = d * zAxis, sign = z < 0 ? -1.0 : 1.0;
            // a point beyond the apex lies on the other half of the cone (v < 0), on the surface line of the opposite u
            double u = Math.Atan2(sign * (d * yAxis), sign * (d * xAxis));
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
            double r = (v + vOffset) * Math.Sin(openingAngle);
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(location + (v + vOffset) * Math.Cos(openingAngle) * zAxis, r * xAxis, r * yAxis, umin, umax - umin);
            return e;
        }
        public override GeoPoint2D[] GetLineIntersection(GeoPoint startPoint, GeoVector direction)
        {
            // relative to the apex: x² + y² = tan²(a)·z², both halves of the cone (v < 0 is the half behind the apex)
            GeoVector s = startPoint - location;
            double k = Math.Tan(openingAngle) * Math.Tan(openingAngle);
            double sx = s * xAxis, sy = s * yAxis, sz = s * zAxis, dx = direction * xAxis, dy = direction * yAxis, dz = direction * zAxis;
            double a = dx * dx + dy * dy - k * dz * dz, b = 2 * (sx * dx + sy * dy - k * sz * dz), c = sx * sx + sy * sy - k * sz * sz;
            List<double> roots = new List<double>();
            if (Math.Abs(a) < 1e-300) { if (Math.Abs(b) > 1e-300) roots.Add(-c / b); }
            else
            {
                double disc = b * b - 4 * a * c;
                if (disc >= 0) roots.AddRange(disc == 0 ? new double[] { -b / (2 * a) } : new double[] { (-b - Math.Sqrt(disc)) / (2 * a), (-b + Math.Sqrt(disc)) / (2 * a) });
            }
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            foreach (double t in roots)
            {
                GeoVector d = s + t * direction;
                double v = (d * zAxis) / Math.Cos(openingAngle), sign = v < 0 ? -1.0 : 1.0;
                res.Add(new GeoPoint2D(Math.Atan2(sign * (d * yAxis), sign * (d * xAxis)), v - vOffset));
            }
            return res.ToArray();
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
        public override bool SameGeometry(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, double precision, out ModOp2D firstToSecond)
        {
            firstToSecond = default;
            if (!(other is ConicalSurface o)) return false;
            if ((location | o.location) > precision || Math.Abs(openingAngle - o.openingAngle) > precision || !Precision.SameDirection(zAxis, o.zAxis)) return false;
            // the same cone: u turned (and mirrored with the other handedness of the frame), v shifted by the offsets
            double sign = (xAxis ^ yAxis) * (o.xAxis ^ o.yAxis) > 0.0 ? 1.0 : -1.0;
            firstToSecond = new ModOp2D(sign, 0.0, Math.Atan2(xAxis * o.yAxis, xAxis * o.xAxis), 0.0, 1.0, vOffset - o.vOffset);
            return true;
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
