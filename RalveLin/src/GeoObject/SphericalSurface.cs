/*
 * Maps parameters (u, v) to points of an ellipsoid spanned by three axis vectors around a centre,
 * and inverts that map in PositionOf by solving for coordinates in the axis frame and turning them
 * into angles. Derivatives, the normal and the iso-parameter ellipse arcs all come from the same
 * formula. Modify, ReverseOrientation and CopyData change the axes in place, and serialization
 * writes and reads the four fields under matching keys.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Sphere (or ellipsoid): Location + cos(v)·(cos(u)·XAxis + sin(u)·YAxis) + sin(v)·ZAxis,
    /// u periodic with 2π, v from -π/2 (south pole) to π/2 (north pole).
    /// </summary>
    [Serializable]
    public class SphericalSurface : ISurfaceImpl, ISerializable
    {
        private GeoPoint location;
        private GeoVector xAxis;
        private GeoVector yAxis;
        private GeoVector zAxis;

        public SphericalSurface(GeoPoint location, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis)
        {
            this.location = location;
            this.xAxis = xAxis;
            this.yAxis = yAxis;
            this.zAxis = zAxis;
        }

        public GeoPoint Location => location;
        public GeoVector XAxis => xAxis;
        public GeoVector YAxis => yAxis;
        public GeoVector ZAxis => zAxis;
        public double RadiusX => xAxis.Length;
        public double RadiusY => yAxis.Length;
        public double RadiusZ => zAxis.Length;
        /// <summary>
        /// True for a sphere (all three radii equal), false for an ellipsoid.
        /// </summary>
        public bool IsRealSphere => Math.Abs(RadiusX - RadiusY) < Precision.eps && Math.Abs(RadiusX - RadiusZ) < Precision.eps;

        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            // With uv = (0, 0) this gives location + xAxis; with v = π/2 it gives location + zAxis
            // for every u, which is why the poles are singular.
            return location + Math.Cos(uv.y) * (Math.Cos(uv.x) * xAxis + Math.Sin(uv.x) * yAxis) + Math.Sin(uv.y) * zAxis;
        }
        public override GeoVector UDirection(GeoPoint2D uv) => Math.Cos(uv.y) * (-Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis);
        public override GeoVector VDirection(GeoPoint2D uv) => -Math.Sin(uv.y) * (Math.Cos(uv.x) * xAxis + Math.Sin(uv.x) * yAxis) + Math.Cos(uv.y) * zAxis;
        /// <summary>
        /// The u-derivative is taken without its cos(v) factor, so the cross product stays non-zero
        /// at v = ±π/2. At uv = (0, 0) it is yAxis ^ zAxis, so the handedness of the axes decides
        /// whether the normal points out or in.
        /// </summary>
        public override GeoVector GetNormal(GeoPoint2D uv)
        {
            // also defined at the poles, where UDirection vanishes
            GeoVector n = (-Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis) ^ VDirection(uv);
            return n;
        }
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            GeoVector d = p - location;
            // Cramer's rule: det is the triple product of the axes, and x, y, z below are the
            // coordinates with d = x·xAxis + y·yAxis + z·zAxis.
            double det = xAxis * (yAxis ^ zAxis);
            double x = d * (yAxis ^ zAxis) / det;
            double y = xAxis * (d ^ zAxis) / det;
            double z = xAxis * (yAxis ^ d) / det;
            double u = Math.Atan2(y, x);
            // Brings u into [0, 2π) to match GetNaturalBounds.
            if (u < 0.0) u += 2.0 * Math.PI;
            return new GeoPoint2D(u, Math.Atan2(z, Math.Sqrt(x * x + y * y)));
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            Ellipse e = Ellipse.Construct();
            // Meridian arc at fixed u: it starts at angle vmin and sweeps vmax − vmin, with zAxis
            // as the second axis.
            e.SetEllipseArcCenterAxis(location, Math.Cos(u) * xAxis + Math.Sin(u) * yAxis, zAxis, vmin, vmax - vmin);
            return e;
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            Ellipse e = Ellipse.Construct();
            // Parallel at fixed v: both in-plane axes are scaled by cos(v) and the centre is
            // raised by sin(v)·zAxis.
            e.SetEllipseArcCenterAxis(location + Math.Sin(v) * zAxis, Math.Cos(v) * xAxis, Math.Cos(v) * yAxis, umin, umax - umin);
            return e;
        }
        public override ISurface Clone() => new SphericalSurface(location, xAxis, yAxis, zAxis) { usedArea = usedArea };
        public override void CopyData(ISurface copyFrom)
        {
            SphericalSurface o = (SphericalSurface)copyFrom;
            location = o.location;
            xAxis = o.xAxis;
            yAxis = o.yAxis;
            zAxis = o.zAxis;
            usedArea = o.usedArea;
        }
        public override void Modify(ModOp m)
        {
            location = m * location;
            xAxis = m * xAxis;
            yAxis = m * yAxis;
            zAxis = m * zAxis;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (-u,v): the y axis flips and with it the normal
            yAxis = -yAxis;
            // Flipping yAxis keeps the geometry unchanged under (u, v) → (−u, v), since cos(−u)·x
            // + sin(−u)·(−y) = cos(u)·x + sin(u)·y. The returned map does that conversion for old
            // parameters.
            return new ModOp2D(-1.0, 0.0, 0.0, 0.0, 1.0, 0.0);
        }
        public override ISurface GetOffsetSurface(double offset)
        {
            // Only RadiusX sets the scale. For a right-handed frame with r = 10 and offset = 2, f
            // = 12/10 = 1.2. A left-handed frame gives 8/10 instead, because its normal points
            // inward.
            double r = RadiusX, f = ((xAxis ^ yAxis) * zAxis > 0 ? r + offset : r - offset) / r;
            return new SphericalSurface(location, f * xAxis, f * yAxis, f * zAxis);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = 0.0;
            umax = 2.0 * Math.PI;
            vmin = -Math.PI / 2.0;
            vmax = Math.PI / 2.0;
        }
        /// <summary>
        /// Both poles are listed because UDirection is zero there (cos v = 0).
        /// </summary>
        public override double[] GetVSingularities() => new double[] { -Math.PI / 2.0, Math.PI / 2.0 };
        public override bool IsUPeriodic => true;
        public override bool IsVPeriodic => false;
        public override double UPeriod => 2.0 * Math.PI;
        public override double VPeriod => 0.0;

        /// <summary>
        /// The keys read here must stay identical to those written in GetObjectData.
        /// </summary>
        protected SphericalSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            xAxis = (GeoVector)info.GetValue("XAxis", typeof(GeoVector));
            yAxis = (GeoVector)info.GetValue("YAxis", typeof(GeoVector));
            zAxis = (GeoVector)info.GetValue("ZAxis", typeof(GeoVector));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Location", location);
            info.AddValue("XAxis", xAxis);
            info.AddValue("YAxis", yAxis);
            info.AddValue("ZAxis", zAxis);
        }
    }
}
