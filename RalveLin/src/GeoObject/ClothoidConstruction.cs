using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Constructions with clothoids (transition curves, curvature s/A²): a clothoid placed at a point and direction, the
    /// basic curve of road design (clothoid, circular arc, clothoid) between two tangents, and station lines across a
    /// clothoid.
    /// </summary>
    public static class ClothoidConstruction
    {
        /// <summary>
        /// The clothoid with parameter <paramref name="parameter"/> from arc length <paramref name="startLength"/> to
        /// <paramref name="endLength"/> in <paramref name="plane"/>, starting at <paramref name="first"/>. It leaves
        /// <paramref name="first"/> towards <paramref name="second"/> (its tangent there, or with
        /// <paramref name="chordDirection"/> its chord from start to end points that way) and bends to the left (seen from
        /// the plane's normal) or to the right when <paramref name="clockwise"/>.
        /// </summary>
        public static Clothoid Create(Plane plane, GeoPoint first, GeoPoint second, double parameter, double startLength, double endLength, bool clockwise, bool chordDirection)
        {
            GeoVector2D wanted = plane.Project(second - first);
            if (wanted.Length <= Precision.eps) throw new ArgumentException("The direction of the clothoid is missing.");
            double sense = clockwise ? -1.0 : 1.0;
            GeoPoint2D p0 = Clothoid.Evaluate(parameter, startLength);
            double localAngle;
            if (chordDirection)
            {
                GeoPoint2D p1 = Clothoid.Evaluate(parameter, endLength);
                localAngle = Math.Atan2(p1.y - p0.y, p1.x - p0.x);
            }
            else
            {
                double h = 0.5 * (startLength / parameter) * (startLength / parameter);
                localAngle = endLength >= startLength ? h : h + Math.PI; // running backwards the curve leaves against its tangent
            }
            double rotation = Math.Atan2(wanted.y, wanted.x) - sense * localAngle;
            GeoVector x = plane.ToGlobal(new GeoVector2D(Math.Cos(rotation), Math.Sin(rotation)));
            GeoVector y = sense * plane.ToGlobal(new GeoVector2D(-Math.Sin(rotation), Math.Cos(rotation)));
            Clothoid res = Clothoid.Construct();
            res.SetData(first - (p0.x * x + p0.y * y), x, y, parameter, startLength, endLength);
            return res;
        }

        /// <summary>
        /// The symmetric basic curve between the tangent from <paramref name="entry"/> to the intersection point
        /// <paramref name="vertex"/> and the tangent from <paramref name="vertex"/> to <paramref name="exit"/>: a clothoid with
        /// parameter <paramref name="parameter"/> from the first tangent into the circular arc of <paramref name="radius"/>,
        /// the arc, and the mirrored clothoid out to the second tangent.
        /// </summary>
        public static ICurve[] Basic(Plane plane, GeoPoint entry, GeoPoint vertex, GeoPoint exit, double parameter, double radius)
        {
            GeoVector2D d1 = plane.Project(vertex - entry), d2 = plane.Project(exit - vertex);
            if (d1.Length <= Precision.eps || d2.Length <= Precision.eps) throw new ArgumentException("The tangent points must differ from the intersection point.");
            double turn = Math.Atan2(d1.x * d2.y - d1.y * d2.x, d1.x * d2.x + d1.y * d2.y); // deflection, positive to the left
            double deflection = Math.Abs(turn);
            if (deflection <= 1e-9 || deflection >= Math.PI - 1e-9) throw new ArgumentException("The tangents must meet at an angle.");
            double sense = turn > 0 ? 1.0 : -1.0;
            double length = parameter * parameter / radius; // clothoid length up to the radius
            double tau = length / (2.0 * radius); // tangent angle at its end
            if (2.0 * tau > deflection) throw new ArgumentException("The clothoids are too long for this deflection: use a smaller parameter or a larger radius.");
            GeoPoint2D end = Clothoid.Evaluate(parameter, length);
            double shift = end.y - radius * (1.0 - Math.Cos(tau));
            double centerAbscissa = end.x - radius * Math.Sin(tau);
            double tangentLength = centerAbscissa + (radius + shift) * Math.Tan(deflection / 2.0);
            GeoVector u1 = plane.ToGlobal(d1.Normalized), u2 = plane.ToGlobal(d2.Normalized);
            GeoVector n = plane.Normal.Normalized;
            GeoPoint start = vertex - tangentLength * u1, finish = vertex + tangentLength * u2;
            Clothoid first = Clothoid.Construct();
            first.SetData(start, u1, sense * (n ^ u1), parameter, 0.0, length);
            Clothoid last = Clothoid.Construct();
            last.SetData(finish, -u2, sense * (n ^ u2), parameter, length, 0.0);
            GeoPoint arcStart = first.EndPoint;
            GeoVector toCenter = sense * (n ^ first.EndDirection.Normalized);
            GeoPoint center = arcStart + radius * toCenter;
            Plane arcPlane = new Plane(center, plane.DirectionX, sense * plane.DirectionY);
            GeoVector2D a = arcPlane.Project(arcStart - center);
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(arcPlane, center, radius, Math.Atan2(a.y, a.x), deflection - 2.0 * tau);
            if (deflection - 2.0 * tau <= 1e-9) return new ICurve[] { first, last };
            return new ICurve[] { first, arc, last };
        }

        /// <summary>
        /// Lines across <paramref name="clothoid"/> every <paramref name="interval"/> along it from the arc length
        /// <paramref name="start"/> to its end, reaching <paramref name="left"/> to the left and <paramref name="right"/> to the
        /// right (seen from <paramref name="normal"/>).
        /// </summary>
        public static ICurve[] CrossSections(Clothoid clothoid, double start, double interval, double left, double right, GeoVector normal)
        {
            if (!(interval > 0.0)) throw new ArgumentException("The interval must be positive.");
            List<ICurve> res = new List<ICurve>();
            double length = clothoid.Length;
            for (int i = 0; start + i * interval <= length + Precision.eps && res.Count <= 2000; i++)
            {
                res.Add(StationLine(clothoid, Math.Min(start + i * interval, length), left, right, false, normal));
            }
            return res.ToArray();
        }

        /// <summary>
        /// The line across <paramref name="clothoid"/> at the arc length <paramref name="station"/> (to the left by
        /// <paramref name="left"/>, to the right by <paramref name="right"/>, seen from <paramref name="normal"/>); with
        /// <paramref name="tangent"/> the tangent there instead (forward by <paramref name="left"/>, back by
        /// <paramref name="right"/>).
        /// </summary>
        public static Line StationLine(Clothoid clothoid, double station, double left, double right, bool tangent, GeoVector normal)
        {
            double position = clothoid.PositionAtLength(station);
            GeoPoint p = clothoid.PointAt(position);
            GeoVector t = clothoid.DirectionAt(position);
            if (t.IsNullVector()) throw new ArgumentException("The clothoid has no direction at this station.");
            t = t.Normalized;
            GeoVector side = tangent ? t : normal ^ t;
            if (side.IsNullVector()) throw new ArgumentException("The normal must not be parallel to the clothoid.");
            side = side.Normalized;
            if (left + right <= Precision.eps) throw new ArgumentException("The station line has no length.");
            return Line.TwoPoints(p - right * side, p + left * side);
        }
    }
}
