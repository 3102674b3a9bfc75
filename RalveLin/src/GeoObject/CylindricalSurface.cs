/*
 * Models a cylinder that may be elliptical, built from a location and three axis vectors that need
 * be neither unit length nor orthogonal. PointAt maps (u, v) through cos u and sin u on the x and
 * y axes plus v along the z axis, and PositionOf inverts that mapping by solving the oblique
 * coordinate system with Cramer's rule. GetLineIntersection and GetTangentCurves work in this same
 * parametrisation. Modify, CopyData and ReverseOrientation rewrite the four fields in place, while
 * Clone and GetOffsetSurface build new instances. Serialization stores the four fields under fixed
 * keys after the base data.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// (Elliptical) cylinder: Location + cos(u)·XAxis + sin(u)·YAxis + v·ZAxis. u is periodic with 2π.
    /// </summary>
    [Serializable]
    public class CylindricalSurface : ISurfaceImpl, ICylinder, ISerializable
    {
        /// <summary>
        /// The lengths of xAxis and yAxis are the radii in those directions, and the length of
        /// zAxis scales v, so v = 1 lies one zAxis length above the base ellipse.
        /// </summary>
        private GeoPoint location;
        private GeoVector xAxis;
        private GeoVector yAxis;
        private GeoVector zAxis;

        public CylindricalSurface(GeoPoint location, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis)
        {
            this.location = location;
            this.xAxis = xAxis;
            this.yAxis = yAxis;
            this.zAxis = zAxis;
        }
        /// <summary>
        /// Builds orthogonal axes of the given radius. For radius 2, refDirection (1,0,0) and axis
        /// (0,0,1), xAxis becomes (2,0,0) and yAxis (0,2,0), while zAxis stays the unnormalised
        /// axis.
        /// </summary>
        public CylindricalSurface(GeoPoint location, double radius, GeoVector refDirection, GeoVector axis)
            : this(location, radius * refDirection.Normalized, radius * (axis ^ refDirection).Normalized, axis)
        {
        }

        public GeoPoint Location => location;
        public GeoVector XAxis => xAxis;
        public GeoVector YAxis => yAxis;
        public GeoVector ZAxis => zAxis;
        public double RadiusX => xAxis.Length;
        public double RadiusY => yAxis.Length;
        /// <summary>
        /// Returns only the xAxis length, so for an elliptical cylinder it equals RadiusX.
        /// GetDistance and GetOffsetSurface both rely on this value.
        /// </summary>
        public double Radius => xAxis.Length;
        /// <summary>
        /// The direction of the axis (the ZAxis).
        /// </summary>
        public GeoVector Axis => zAxis;
        /// <summary>
        /// The explicit interface form returns the axis as a line through location, unlike the
        /// public Axis, which is only the direction.
        /// </summary>
        Axis ICylinder.Axis => new Axis(location, zAxis);
        /// <summary>
        /// True for a right-handed (x, y, z) system. In that case GetNormal points away from the
        /// axis: with unit x, y and z at u = 0 the normal is y ^ z = x.
        /// </summary>
        public bool OutwardOriented => (xAxis ^ yAxis) * zAxis > 0;
        /// <summary>
        /// True for a circular (not elliptical) cylinder.
        /// </summary>
        public bool IsRealCylinder => Math.Abs(xAxis.Length - yAxis.Length) < Precision.eps && Math.Abs(xAxis * yAxis) < Precision.eps * xAxis.Length;

        public override GeoPoint PointAt(GeoPoint2D uv) => location + Math.Cos(uv.x) * xAxis + Math.Sin(uv.x) * yAxis + uv.y * zAxis;
        public override GeoVector UDirection(GeoPoint2D uv) => -Math.Sin(uv.x) * xAxis + Math.Cos(uv.x) * yAxis;
        public override GeoVector VDirection(GeoPoint2D uv) => zAxis;
        /// <summary>
        /// The normal is not normalised; its length is the product of the u-direction and zAxis
        /// lengths.
        /// </summary>
        public override GeoVector GetNormal(GeoPoint2D uv) => UDirection(uv) ^ zAxis;
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            // coordinates in the (not necessarily orthogonal) system xAxis, yAxis, zAxis
            GeoVector d = p - location;
            // The triple product is the volume spanned by the axes. Cramer's rule divides by it to
            // get the coordinates of d in the axis system.
            double det = xAxis * (yAxis ^ zAxis);
            double x = d * (yAxis ^ zAxis) / det;
            double y = xAxis * (d ^ zAxis) / det;
            double z = xAxis * (yAxis ^ d) / det;
            // Atan2 returns u in (-π, π], so a point on the y < 0 side gets a negative u even
            // though the natural bounds are 0..2π. A point at location + xAxis + 3·zAxis gives (0,
            // 3).
            return new GeoPoint2D(Math.Atan2(y, x), z);
        }
        public override double GetDistance(GeoPoint p)
        {
            // The foot of p on the axis line. The result is the absolute gap between the distance
            // to the axis and Radius, so points inside and outside both give positive values.
            GeoPoint onAxis = location + ((p - location) * zAxis / (zAxis * zAxis)) * zAxis;
            return Math.Abs((p | onAxis) - Radius);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            return Line.MakeLine(PointAt(new GeoPoint2D(u, vmin)), PointAt(new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            Ellipse e = Ellipse.Construct();
            // The arc lies at height v, starts at umin and sweeps umax - umin. The same axis
            // vectors are used, so it is elliptical when the cylinder is.
            e.SetEllipseArcCenterAxis(location + v * zAxis, xAxis, yAxis, umin, umax - umin);
            return e;
        }
        /// <summary>
        /// The lines where the cylinder runs parallel to <paramref name="direction"/>: normal·direction = a·cos(u) + b·sin(u)
        /// vanishes at u0 + k·π; every such line within umin..umax (a bound included) is given, none when seen along the axis.
        /// </summary>
        public override Curve2D.ICurve2D[] GetTangentCurves(GeoVector direction, double umin, double umax, double vmin, double vmax)
        {
            // The normal at u is cos u·(y ^ z) - sin u·(x ^ z), so normal·direction = a·cos u +
            // b·sin u. Its zeros are u0 = atan2(a, -b) plus multiples of π.
            double a = (yAxis ^ zAxis) * direction, b = -((xAxis ^ zAxis) * direction);
            List<Curve2D.ICurve2D> res = new List<Curve2D.ICurve2D>();
            // Both coefficients vanish, relative to the vector sizes, when direction runs along
            // the axis. Then no silhouette line exists and an empty array is returned.
            if (Math.Abs(a) + Math.Abs(b) <= 1e-10 * direction.Length * ((yAxis ^ zAxis).Length + (xAxis ^ zAxis).Length)) return res.ToArray();
            double u0 = Math.Atan2(a, -b);
            // Starts at the first u0 + k·π that is not below umin and steps by π up to umax, with
            // tolerances on both ends. With umin 0, umax 2π and u0 = 0, this gives lines at 0, π
            // and 2π.
            for (double u = u0 + Math.Ceiling((umin - u0) / Math.PI - 1e-9) * Math.PI; u <= umax + 1e-9 * Math.PI; u += Math.PI)
            {
                // Clamping places a line found just beyond a bound through the tolerance exactly
                // on that bound.
                double onBounds = Math.Max(umin, Math.Min(umax, u));
                res.Add(new Curve2D.Line2D(new GeoPoint2D(onBounds, vmin), new GeoPoint2D(onBounds, vmax)));
            }
            return res.ToArray();
        }
        public override GeoPoint2D[] GetLineIntersection(GeoPoint startPoint, GeoVector direction)
        {
            // in local coordinates: (x0 + t·dx)² / rx² + (y0 + t·dy)² / ry² = 1 for orthogonal axes
            ModOp toLocal = new ModOp(xAxis, yAxis, zAxis, location).GetInverse();
            // In the inverse of the axis frame the cylinder becomes x² + y² = 1. This affine map
            // keeps the line parameter t, so the t values also hold for the world line.
            GeoPoint s = toLocal * startPoint;
            GeoVector d = toLocal * direction;
            double a = d.x * d.x + d.y * d.y, b = 2 * (s.x * d.x + s.y * d.y), c = s.x * s.x + s.y * s.y - 1.0;
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            // A direction with no x or y part in local coordinates runs along the axis and yields
            // no intersection.
            if (a < 1e-300) return res.ToArray();
            double disc = b * b - 4 * a * c;
            if (disc < 0) return res.ToArray();
            double sq = Math.Sqrt(disc);
            // An exactly zero discriminant is a tangent line with one point; otherwise there are
            // two, ordered by t.
            foreach (double t in disc == 0 ? new double[] { -b / (2 * a) } : new double[] { (-b - sq) / (2 * a), (-b + sq) / (2 * a) })
            {
                res.Add(PositionOf(startPoint + t * direction));
            }
            return res.ToArray();
        }
        public override ISurface Clone() => new CylindricalSurface(location, xAxis, yAxis, zAxis);
        public override void CopyData(ISurface copyFrom)
        {
            // The cast throws an InvalidCastException if copyFrom is not a CylindricalSurface.
            CylindricalSurface o = (CylindricalSurface)copyFrom;
            location = o.location;
            xAxis = o.xAxis;
            yAxis = o.yAxis;
            zAxis = o.zAxis;
        }
        public override void Modify(ModOp m)
        {
            // Transforming the point and the three vectors keeps the same form of the surface,
            // because PointAt is affine in the axes.
            location = m * location;
            xAxis = m * xAxis;
            yAxis = m * yAxis;
            zAxis = m * zAxis;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (u,-v): the axis flips and with it the normal
            zAxis = -zAxis;
            // After zAxis is negated, the old (u, v) lies at (u, -v). The returned 2D map converts
            // old parameters to new ones, and the normal flips because it is built from zAxis.
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 0.0);
        }
        public override ISurface GetOffsetSurface(double offset)
        {
            // A positive offset moves along the normal. With r = 10 and offset 2 an outward
            // surface gets factor 1.2 (radius 12), and an inward one gets 0.8 (radius 8).
            double r = Radius, f = OutwardOriented ? (r + offset) / r : (r - offset) / r;
            return new CylindricalSurface(location, f * xAxis, f * yAxis, zAxis);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            // u spans one period and v is unbounded in both directions.
            umin = 0.0;
            umax = 2.0 * Math.PI;
            vmin = double.NegativeInfinity;
            vmax = double.PositiveInfinity;
        }
        public override bool IsUPeriodic => true;
        public override double UPeriod => 2.0 * Math.PI;
        public override bool SameGeometry(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, double precision, out ModOp2D firstToSecond)
        {
            firstToSecond = default;
            if (!(other is CylindricalSurface o)) return false;
            if (Math.Abs(o.Radius - Radius) > precision || !Precision.SameDirection(zAxis, o.zAxis, true)) return false;
            GeoVector d = location - o.location;
            GeoVector dz = o.zAxis.Normalized;
            // Removes the part of the location difference that runs along the other axis. Any rest
            // means the two axes are parallel but not the same line.
            if ((d - (d * dz) * dz).Length > precision) return false; // axes are not the same line
            GeoPoint2D[] src = { new GeoPoint2D(0, 0), new GeoPoint2D(1, 0), new GeoPoint2D(0, 1) };
            GeoPoint2D[] dst = new GeoPoint2D[3];
            // Three uv points are mapped through 3D into the other surface's uv, and the 2D
            // transform is fitted to those pairs.
            for (int i = 0; i < 3; ++i) dst[i] = o.PositionOf(PointAt(src[i]));
            firstToSecond = ModOp2D.Fit(src, dst, true);
            return true;
        }

        /// <summary>
        /// Reads the same keys that GetObjectData writes, after the base class has read its own
        /// data.
        /// </summary>
        protected CylindricalSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            xAxis = (GeoVector)info.GetValue("XAxis", typeof(GeoVector));
            yAxis = (GeoVector)info.GetValue("YAxis", typeof(GeoVector));
            zAxis = (GeoVector)info.GetValue("ZAxis", typeof(GeoVector));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The base data goes first. The four keys must stay the same as in the deserialization
            // constructor.
            base.GetObjectData(info, context);
            info.AddValue("Location", location);
            info.AddValue("XAxis", xAxis);
            info.AddValue("YAxis", yAxis);
            info.AddValue("ZAxis", zAxis);
        }
    }
}
