using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Distances of moved/copied surface features measured on the face they sit on: points are
    /// projected onto the face's surface and distances are walked on the surface (in
    /// <see cref="Steps"/> pieces, so that curved faces measure along the surface).
    /// </summary>
    public static class FacePlacementDistance
    {
        private const int Steps = 32;

        /// <summary>Projects <paramref name="point"/> onto the face; false if it can't.</summary>
        public static bool TryProject(Face face, GeoPoint point, out GeoPoint projected)
        {
            projected = point;
            if (face?.Surface == null || !point.IsValid) return false;
            GeoPoint2D uv = face.Surface.PositionOf(point);
            if (!double.IsFinite(uv.x) || !double.IsFinite(uv.y)) return false;
            projected = face.Surface.PointAt(uv);
            return projected.IsValid;
        }

        /// <summary>The distance on the face from the base point to the target in the given direction.</summary>
        /// <remarks>The length of the path on the surface between both projected points, negative when the target lies
        /// against <paramref name="direction"/>. Without a face the straight distance along the direction.</remarks>
        public static double Measure(Face face, GeoPoint basePoint, GeoPoint target, GeoVector direction)
        {
            if (!TryProject(face, basePoint, out GeoPoint start) || !TryProject(face, target, out GeoPoint end))
            {
                GeoVector straight = target - basePoint;
                return direction.IsValid() && !direction.IsNullVector() ? straight * direction.Normalized : straight.Length;
            }
            GeoPoint2D uv0 = face.Surface.PositionOf(start), uv1 = face.Surface.PositionOf(end);
            double length = 0.0;
            GeoPoint last = start;
            for (int i = 1; i <= Steps; i++)
            {
                double t = (double)i / Steps;
                GeoPoint p = face.Surface.PointAt(new GeoPoint2D(uv0.x + t * (uv1.x - uv0.x), uv0.y + t * (uv1.y - uv0.y)));
                length += p | last;
                last = p;
            }
            if (direction.IsValid() && !direction.IsNullVector() && (end - start) * direction < 0.0) length = -length;
            return length;
        }

        /// <summary>The point on the face at <paramref name="distance"/> from the base point in the direction.</summary>
        /// <remarks>Walks on the surface from the projected base point, keeping the direction in the tangent plane; false
        /// when there is no direction or the walk leaves the face. The direction is updated to the tangent direction used.</remarks>
        public static bool TryTarget(Face face, GeoPoint basePoint, double distance, ref GeoVector direction, out GeoPoint target)
        {
            target = basePoint;
            if (!double.IsFinite(distance) || !direction.IsValid() || direction.IsNullVector()) return false;
            if (!TryProject(face, basePoint, out GeoPoint current)) return false;
            GeoVector dir = TangentDirection(face, current, direction);
            if (dir.IsNullVector()) return false;
            direction = distance < 0.0 ? -dir : dir;
            double step = distance / Steps;
            for (int i = 0; i < Steps; i++)
            {
                GeoVector stepDirection = TangentDirection(face, current, dir);
                if (stepDirection.IsNullVector()) return false;
                if (!TryProject(face, current + step * stepDirection, out GeoPoint next)) return false;
                dir = stepDirection;
                current = next;
            }
            if (!face.Contains(current, true)) return false;
            target = current;
            return true;
        }

        /// <summary>The direction without its part along the surface normal at <paramref name="p"/>, normalized.</summary>
        private static GeoVector TangentDirection(Face face, GeoPoint p, GeoVector direction)
        {
            GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(p));
            GeoVector tangent = direction;
            if (normal.IsValid() && !normal.IsNullVector())
            {
                normal = normal.Normalized;
                tangent = direction - (direction * normal) * normal;
            }
            return tangent.Length < Precision.eps ? GeoVector.NullVector : tangent.Normalized;
        }
    }
}
