/*
 * Represents an infinite plane for the surface framework: parameters (u,v) map linearly onto 3D
 * through Location, DirectionX and DirectionY, which need be neither unit length nor
 * perpendicular. PositionOf inverts PointAt, and GetProjectedCurve, GetLineIntersection and
 * SameGeometry use it to get back into (u,v). The normal is a separate field. The four-vector
 * constructor takes it as given, while the other constructors and Modify derive it as the unit
 * cross product of the two directions. Serialization writes and reads the four fields under
 * matching keys.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A plane as a surface: Location + u·DirectionX + v·DirectionY, normal DirectionX × DirectionY.
    /// </summary>
    [Serializable]
    public class PlaneSurface : ISurfaceImpl, ISerializable
    {
        private GeoPoint location;
        private GeoVector uDirection;
        private GeoVector vDirection;
        /// <summary>
        /// May be of any length when passed to the four-vector constructor; GetDistance and
        /// GetOffsetSurface normalize it before use.
        /// </summary>
        private GeoVector normal;

        public PlaneSurface(Plane plane)
            : this(plane.Location, plane.DirectionX, plane.DirectionY, plane.Normal)
        {
        }
        public PlaneSurface(GeoPoint p1, GeoPoint p2, GeoPoint p3)
            : this(new Plane(p1, p2, p3))
        {
        }
        public PlaneSurface(GeoPoint location, GeoVector uDirection, GeoVector vDirection, GeoVector normal)
        {
            this.location = location;
            this.uDirection = uDirection;
            this.vDirection = vDirection;
            this.normal = normal;
        }
        public PlaneSurface(GeoPoint location, GeoVector uDirection, GeoVector vDirection)
            : this(location, uDirection, vDirection, (uDirection ^ vDirection).Normalized)
        {
        }

        public GeoPoint Location => location;
        public GeoVector DirectionX => uDirection;
        public GeoVector DirectionY => vDirection;
        public GeoVector Normal => normal;
        public Plane Plane => new Plane(location, uDirection, vDirection);

        public override GeoPoint PointAt(GeoPoint2D uv) => location + uv.x * uDirection + uv.y * vDirection;
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            // solve p - location = u·dirX + v·dirY + w·normal
            GeoVector d = p - location;
            // Cramer's rule on the 3x3 system. det is the triple product of the three columns, and
            // the normal part w is dropped, so a point off the plane is projected along the
            // normal. Example: dirX (2,0,0), dirY (0,1,0), normal (0,0,1) and d (4,3,5) give det 2
            // and u = 4/2 = 2; (2,0,0)·(3,-4,0) = 6, so v = 3.
            double det = uDirection * (vDirection ^ normal);
            double u = d * (vDirection ^ normal) / det;
            double v = uDirection * (d ^ normal) / det;
            return new GeoPoint2D(u, v);
        }
        public override GeoVector UDirection(GeoPoint2D uv) => uDirection;
        public override GeoVector VDirection(GeoPoint2D uv) => vDirection;
        public override GeoVector GetNormal(GeoPoint2D uv) => normal;
        public override double GetDistance(GeoPoint p) => Math.Abs((p - location) * normal.Normalized);
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            return Line.MakeLine(PointAt(new GeoPoint2D(u, vmin)), PointAt(new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            return Line.MakeLine(PointAt(new GeoPoint2D(umin, v)), PointAt(new GeoPoint2D(umax, v)));
        }
        public override ICurve2D GetProjectedCurve(ICurve curve, double precision)
        {
            // the plane's coordinate system is orthonormal, (u,v) may be skewed or scaled: map with the linear part
            Plane pl = new Plane(location, uDirection, vDirection);
            ICurve2D res = curve.GetProjectedCurve(pl);
            // ex and ey are the (u,v) coordinates of the plane's unit axes, so a point with plane
            // coordinates (x,y) has parameters x·ex + y·ey; toUv is built from these two columns.
            GeoPoint2D ex = PositionOf(location + pl.DirectionX), ey = PositionOf(location + pl.DirectionY);
            ModOp2D toUv = new ModOp2D(ex.x, ey.x, 0.0, ex.y, ey.y, 0.0);
            // When (u,v) already equal the plane's own coordinates, for example with perpendicular
            // unit directions, the projected curve is returned unchanged.
            if (res == null || toUv.IsIdentity(1e-12)) return res;
            return res.GetModified(toUv);
        }
        public override GeoPoint2D[] GetLineIntersection(GeoPoint startPoint, GeoVector direction)
        {
            double dn = direction * normal;
            // A direction with no component along the normal gives no intersection, even when the
            // line lies in the plane.
            if (Math.Abs(dn) < 1e-300) return new GeoPoint2D[0];
            // Example: start (0,0,5), direction (0,0,-2) and a plane through the origin with
            // normal (0,0,1) give dn = -2 and t = -5/-2 = 2.5, which reaches the origin.
            double t = ((location - startPoint) * normal) / dn;
            return new GeoPoint2D[] { PositionOf(startPoint + t * direction) };
        }
        public override ISurface Clone() => new PlaneSurface(location, uDirection, vDirection, normal);
        public override void CopyData(ISurface copyFrom)
        {
            PlaneSurface o = (PlaneSurface)copyFrom;
            location = o.location;
            uDirection = o.uDirection;
            vDirection = o.vDirection;
            normal = o.normal;
        }
        public override void Modify(ModOp m)
        {
            location = m * location;
            uDirection = m * uDirection;
            vDirection = m * vDirection;
            // The normal is rebuilt from the transformed directions instead of being transformed
            // itself, so it stays the unit cross product even after a scaling or mirroring.
            normal = (uDirection ^ vDirection).Normalized;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (u,-v): the v direction and the normal flip
            vDirection = -vDirection;
            // PointAt(u,-v) with the flipped v direction gives the same point as before, so the
            // returned map converts old parameters to new ones.
            normal = -normal;
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 0.0);
        }
        public override ISurface GetOffsetSurface(double offset)
        {
            // Moves the origin by offset along the unit normal and keeps the directions, so (u,v)
            // mean the same on both planes.
            return new PlaneSurface(location + offset * normal.Normalized, uDirection, vDirection, normal);
        }
        public override ICurve Make3dCurve(ICurve2D curve2d)
        {
            if (curve2d == null) return null;
            return new SurfaceCurve(this, curve2d);
        }
        public override bool SameGeometry(BoundingRect thisBounds, ISurface other, BoundingRect otherBounds, double precision, out ModOp2D firstToSecond)
        {
            firstToSecond = default;
            if (!(other is PlaneSurface o)) return false;
            // The planes coincide when this origin lies on the other within precision and the
            // normals are parallel. The (u,v) map is then fitted from the images of (0,0), (1,0)
            // and (0,1), three points that fix an affine map.
            if (Math.Abs(o.GetDistance(location)) > precision) return false;
            if (!Precision.SameDirection(normal, o.normal, false)) return false;
            GeoPoint2D[] src = { new GeoPoint2D(0, 0), new GeoPoint2D(1, 0), new GeoPoint2D(0, 1) };
            GeoPoint2D[] dst = new GeoPoint2D[3];
            for (int i = 0; i < 3; ++i) dst[i] = o.PositionOf(PointAt(src[i]));
            firstToSecond = ModOp2D.Fit(src, dst, true);
            return true;
        }

        protected PlaneSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            uDirection = (GeoVector)info.GetValue("UDirection", typeof(GeoVector));
            vDirection = (GeoVector)info.GetValue("VDirection", typeof(GeoVector));
            normal = (GeoVector)info.GetValue("Normal", typeof(GeoVector));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Location", location);
            info.AddValue("UDirection", uDirection);
            info.AddValue("VDirection", vDirection);
            info.AddValue("Normal", normal);
        }
    }
}
