using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// A plane in 3D space with its own 2D coordinate system: Location is the origin, DirectionX and DirectionY
    /// (unit, perpendicular) span it, Normal = DirectionX ^ DirectionY.
    /// </summary>
    [Serializable]
    public struct Plane
    {
        private GeoPoint location;
        private GeoVector directionX;
        private GeoVector directionY;
        private GeoVector normal;

        /// <summary>
        /// The plane through <paramref name="location"/> spanned by <paramref name="dirX"/> and <paramref name="dirY"/>;
        /// DirectionY is made perpendicular to DirectionX in the span of both.
        /// </summary>
        public Plane(GeoPoint location, GeoVector dirX, GeoVector dirY)
        {
            GeoVector n = dirX ^ dirY;
            if (dirX.Length == 0.0 || dirY.Length == 0.0 || n.Length <= 1e-12 * dirX.Length * dirY.Length || !n.IsValid())
                throw new PlaneException("Plane: directions are parallel or null", PlaneException.tExceptionType.ConstructorFailed);
            this.location = location;
            directionX = dirX.Normalized;
            normal = n.Normalized;
            directionY = (normal ^ directionX).Normalized;
        }
        /// <summary>
        /// The plane through <paramref name="location"/> with the given normal; the x-direction is chosen arbitrarily
        /// (the projection of the global x-axis, or of the y-axis when the normal is nearly x).
        /// </summary>
        public Plane(GeoPoint location, GeoVector normal)
        {
            if (normal.Length == 0.0 || !normal.IsValid()) throw new PlaneException("Plane: null normal", PlaneException.tExceptionType.ConstructorFailed);
            GeoVector n = normal.Normalized;
            GeoVector dx;
            if (Math.Abs(n.x) < 0.9) dx = GeoVector.XAxis - (GeoVector.XAxis * n) * n;
            else dx = GeoVector.YAxis - (GeoVector.YAxis * n) * n;
            this.location = location;
            this.normal = n;
            directionX = dx.Normalized;
            directionY = (n ^ directionX).Normalized;
        }
        /// <summary>
        /// The plane through three points (x-direction from the first to the second point).
        /// </summary>
        public Plane(GeoPoint p1, GeoPoint p2, GeoPoint p3) : this(p1, p2 - p1, p3 - p1)
        {
        }
        public static Plane XYPlane => new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis);
        public GeoPoint Location
        {
            get { return location; }
            set { location = value; }
        }
        public GeoVector DirectionX => directionX;
        public GeoVector DirectionY => directionY;
        public GeoVector Normal => normal;
        /// <summary>
        /// A plane made by the default constructor has no directions and is not valid.
        /// </summary>
        public bool IsValid()
        {
            return !normal.IsNullVector() && normal.IsValid() && location.IsValid;
        }
        public CoordSys CoordSys => new CoordSys(location, directionX, directionY);
        /// <summary>
        /// Maps plane coordinates (x, y, z along DirectionX, DirectionY, Normal) to global coordinates.
        /// </summary>
        public ModOp ModOpToGlobal => new ModOp(directionX, directionY, normal, location);
        /// <summary>
        /// Signed distance of the point from the plane (positive on the side of the normal).
        /// </summary>
        public double Distance(GeoPoint p)
        {
            return (p - location) * normal;
        }
        public GeoPoint2D Project(GeoPoint p)
        {
            GeoVector d = p - location;
            return new GeoPoint2D(d * directionX, d * directionY);
        }
        public GeoVector2D Project(GeoVector v)
        {
            return new GeoVector2D(v * directionX, v * directionY);
        }
        public GeoPoint ToGlobal(GeoPoint2D p)
        {
            return location + p.x * directionX + p.y * directionY;
        }
        public GeoVector ToGlobal(GeoVector2D v)
        {
            return v.x * directionX + v.y * directionY;
        }
        /// <summary>
        /// Plane coordinates (x, y, z along DirectionX, DirectionY, Normal) of a global point.
        /// </summary>
        public GeoPoint ToLocal(GeoPoint p)
        {
            GeoVector d = p - location;
            return new GeoPoint(d * directionX, d * directionY, d * normal);
        }
        public GeoVector ToLocal(GeoVector v)
        {
            return new GeoVector(v * directionX, v * directionY, v * normal);
        }
        /// <summary>
        /// Turns the plane over: the normal and DirectionY are reversed, DirectionX stays.
        /// </summary>
        public void Reverse()
        {
            normal = -normal;
            directionY = -directionY;
        }
        /// <summary>
        /// The point where the line through <paramref name="p"/> with direction <paramref name="dir"/> meets the plane
        /// (an invalid point if the line is parallel).
        /// </summary>
        public GeoPoint Intersect(GeoPoint p, GeoVector dir)
        {
            double d = dir * normal;
            if (d == 0.0) return GeoPoint.Invalid;
            return p + (-Distance(p) / d) * dir;
        }
        public bool Intersect(GeoPoint p, GeoVector dir, out GeoPoint ip)
        {
            double d = dir * normal;
            if (Math.Abs(d) <= 1e-14 * dir.Length)
            {
                ip = GeoPoint.Invalid;
                return false;
            }
            ip = p + (-Distance(p) / d) * dir;
            return true;
        }
        /// <summary>
        /// The intersection line of the two planes; false if they are parallel.
        /// </summary>
        public bool Intersect(Plane other, out GeoPoint loc, out GeoVector dir)
        {
            dir = normal ^ other.normal;
            if (dir.Length < Precision.epsa)
            {
                loc = GeoPoint.Invalid;
                dir = GeoVector.NullVector;
                return false;
            }
            dir.Norm();
            // walk from this location inside this plane, perpendicular to the line, until the other plane is reached
            GeoVector toLine = dir ^ normal;
            double den = toLine * other.normal;
            loc = location + (-other.Distance(location) / den) * toLine;
            return true;
        }
        /// <summary>
        /// The common point of three planes; false if two of them are parallel.
        /// </summary>
        public static bool Intersect3Planes(Plane p1, Plane p2, Plane p3, out GeoPoint ip)
        {
            return Intersect3Planes(p1.location, p1.normal, p2.location, p2.normal, p3.location, p3.normal, out ip);
        }
        /// <summary>
        /// The common point of three planes given by a point and a normal each; false if two of them are parallel.
        /// </summary>
        public static bool Intersect3Planes(GeoPoint loc1, GeoVector norm1, GeoPoint loc2, GeoVector norm2, GeoPoint loc3, GeoVector norm3, out GeoPoint ip)
        {
            double det = norm1 * (norm2 ^ norm3);
            if (Math.Abs(det) < 1e-12 * norm1.Length * norm2.Length * norm3.Length || det == 0.0)
            {
                ip = GeoPoint.Invalid;
                return false;
            }
            double d1 = norm1 * (loc1 - GeoPoint.Origin), d2 = norm2 * (loc2 - GeoPoint.Origin), d3 = norm3 * (loc3 - GeoPoint.Origin);
            ip = GeoPoint.Origin + (d1 * (norm2 ^ norm3) + d2 * (norm3 ^ norm1) + d3 * (norm1 ^ norm2)) / det;
            return true;
        }
        /// <summary>
        /// The plane that fits the points best (least squares through their centre). <paramref name="maxDistance"/> is the
        /// greatest distance of a point from it; <paramref name="isLinear"/> tells that the points lie on a line (or coincide),
        /// in which case no plane is defined and an invalid plane comes back.
        /// </summary>
        public static Plane FromPoints(GeoPoint[] points, out double maxDistance, out bool isLinear)
        {
            maxDistance = 0.0;
            isLinear = true;
            if (points == null || points.Length < 3) return new Plane();
            GeoPoint c = new GeoPoint(points);
            double[,] cov = new double[3, 3];
            double ext = 0.0;
            foreach (GeoPoint p in points)
            {
                GeoVector d = p - c;
                ext = Math.Max(ext, d.Length);
                for (int i = 0; i < 3; i++)
                    for (int j = 0; j < 3; j++) cov[i, j] += d[i] * d[j];
            }
            if (ext == 0.0) return new Plane();
            var evd = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.DenseOfArray(cov).Evd(MathNet.Numerics.LinearAlgebra.Symmetricity.Symmetric);
            // eigenvalues ascending: the smallest belongs to the normal, the x-direction follows from it as in Plane(location, normal)
            var ev = evd.EigenValues;
            var vec = evd.EigenVectors;
            double l1 = ev[1].Real, l2 = ev[2].Real;
            if (l1 <= 1e-20 * Math.Max(1.0, l2) || Math.Sqrt(Math.Max(0.0, l1)) < Precision.eps * 1e-3) return new Plane();
            GeoVector n = new GeoVector(vec[0, 0], vec[1, 0], vec[2, 0]);
            Plane res;
            try
            {
                res = new Plane(c, n);
            }
            catch (PlaneException)
            {
                return new Plane();
            }
            isLinear = false;
            foreach (GeoPoint p in points) maxDistance = Math.Max(maxDistance, Math.Abs(res.Distance(p)));
            return res;
        }
        public override string ToString()
        {
            return "Plane: " + location.ToString() + " normal " + normal.ToString();
        }
    }
}
