/*
 * Converts between a JwwSolid's four stored corners and a scaled GeoPoint boundary. GetBoundary
 * takes the corners in the order 1, 4, 2, 3, multiplies them by modelScale and drops
 * near-duplicate points, so a solid with a repeated corner comes back as a triangle. SetBoundary
 * does the reverse, dividing by modelScale and filling corner 3 from the last point of a
 * three-point boundary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Jww
{
    internal static class JwwSolidGeometry
    {
        internal static GeoPoint[] GetBoundary(JwwSolid source, double modelScale)
        {
            if (source == null)
            {
                return Array.Empty<GeoPoint>();
            }
            return GetBoundary(
                source.Point1X,
                source.Point1Y,
                source.Point2X,
                source.Point2Y,
                source.Point3X,
                source.Point3Y,
                source.Point4X,
                source.Point4Y,
                modelScale);
        }

        internal static GeoPoint[] GetBoundary(
            double point1X,
            double point1Y,
            double point2X,
            double point2Y,
            double point3X,
            double point3Y,
            double point4X,
            double point4Y,
            double modelScale)
        {
            // The order 1, 4, 2, 3 matches the order JwwFileWriter writes the solid's corners in,
            // and SetBoundary assigns them back in that order.
            var raw = new[]
            {
                new GeoPoint(point1X * modelScale, point1Y * modelScale, 0),
                new GeoPoint(point4X * modelScale, point4Y * modelScale, 0),
                new GeoPoint(point2X * modelScale, point2Y * modelScale, 0),
                new GeoPoint(point3X * modelScale, point3Y * modelScale, 0)
            };
            var result = new List<GeoPoint>(raw.Length);
            foreach (GeoPoint point in raw)
            {
                // The first of any near-equal points is kept: corners 1=(0,0), 4=(2,0), 2=(2,2),
                // 3=(2,2) give three points, (0,0), (2,0), (2,2).
                if (!result.Any(existing => NearlyEqual(existing, point)))
                {
                    result.Add(point);
                }
            }
            return result.ToArray();
        }

        internal static bool SetBoundary(
            JwwSolid target,
            IReadOnlyList<GeoPoint> boundary,
            double modelScale)
        {
            // Only three- or four-point boundaries are accepted, and a zero scale is rejected
            // before the divisions below; on any rejection the target is left unchanged.
            if (target == null
                || boundary == null
                || (boundary.Count != 3 && boundary.Count != 4)
                || modelScale == 0)
            {
                return false;
            }
            target.Point1X = boundary[0].x / modelScale;
            target.Point1Y = boundary[0].y / modelScale;
            target.Point4X = boundary[1].x / modelScale;
            target.Point4Y = boundary[1].y / modelScale;
            target.Point2X = boundary[2].x / modelScale;
            target.Point2Y = boundary[2].y / modelScale;
            // With three points, corner 3 repeats corner 2: boundary (0,0), (2,0), (2,2) at scale
            // 2 gives Point1=(0,0), Point4=(1,0), Point2=(1,1), Point3=(1,1), which GetBoundary
            // collapses back to three points.
            GeoPoint third = boundary.Count == 4 ? boundary[3] : boundary[2];
            target.Point3X = third.x / modelScale;
            target.Point3Y = third.y / modelScale;
            return true;
        }

        private static bool NearlyEqual(GeoPoint first, GeoPoint second)
        {
            // The tolerance is relative: 1e-9 times the largest of 1 and each point's `|` value
            // against Origin, so values of 5 and 3 give a limit of 5e-9.
            double scale = Math.Max(1.0, Math.Max(first | GeoPoint.Origin, second | GeoPoint.Origin));
            return (first | second) <= 1e-9 * scale;
        }
    }
}
