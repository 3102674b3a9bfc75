/*
 * Builds roll loft parameters from two closed planar profile curves, each either a full circle or
 * a rectangle with sharp or quarter-round corners. Pieces breaks a profile into segments; Circle
 * returns null for a non-circle, while Rectangle throws the LoftProfiles error for a
 * non-rectangle. FromProfiles sets a local frame from the bottom profile's centre and axes, then
 * measures the top profile's size and offset in it. A top rectangle is measured along the bottom's
 * X direction, so it must be parallel to the bottom.
 */
using System;
using System.Linq;

namespace RalveLin.SheetMetal
{
    public static class SheetMetalLoftProfiles
    {
        private static System.Exception Invalid()
        {
            return RalveLin.SheetMetal.SheetMetalOperations.Error("LoftProfiles");
        }

        /// <summary>
        /// Only closed planar curves are accepted. A path is flattened on a clone rather than on
        /// the caller's curve, and any other single curve becomes one piece.
        /// </summary>
        private static RalveLin.GeoObject.ICurve[] Pieces(RalveLin.GeoObject.ICurve c)
        {
            if (c == null || !c.IsClosed || c.GetPlanarState() != RalveLin.GeoObject.PlanarState.Planar) throw Invalid();
            if (c is RalveLin.GeoObject.Path p)
            {
                var copy = (RalveLin.GeoObject.Path)p.Clone();
                copy.Flatten();
                return copy.SubCurves;
            }
            if (c is RalveLin.GeoObject.Polyline) return c.SubCurves;
            return [c];
        }

        /// <summary>
        /// Returns the first arc when every piece is a circular arc longer than 1e-6 with a common
        /// centre and radius within 1e-6, and their lengths sum to 2πr within 1e-5. All arcs must
        /// also turn the same way, judged by the sign of the start direction against normal ×
        /// radius vector; otherwise the result is null. Two half circles therefore form a circle,
        /// but two halves running in opposite senses do not.
        /// </summary>
        private static RalveLin.GeoObject.Ellipse Circle(RalveLin.GeoObject.ICurve[] pieces)
        {
            if (pieces.Length == 0 || pieces.Any(c => !(c is RalveLin.GeoObject.Ellipse e) || !e.IsCircle)) return null;
            var first = (RalveLin.GeoObject.Ellipse)pieces[0];
            if (pieces.Cast<RalveLin.GeoObject.Ellipse>().Any(e => e.Center.Distance(first.Center) > 1e-6 || Math.Abs(e.Radius - first.Radius) > 1e-6)
                || Math.Abs(pieces.Sum(c => c.Length) - 2 * Math.PI * first.Radius) > 1e-5) return null;
            int direction = Math.Sign(pieces[0].StartDirection * (first.Plane.Normal ^ (pieces[0].StartPoint - first.Center)));
            return direction == 0 || pieces.Any(c => c.Length <= 1e-6 || Math.Sign(c.StartDirection * (first.Plane.Normal ^ (c.StartPoint - first.Center))) != direction) ? null : first;
        }

        /// <summary>
        /// Recognizes a rectangle made of four lines, optionally with four equal
        /// quarter-circle corners, and returns its centre, X direction, width, depth
        /// and corner radius. Without arcs, cornerRadius is used as the corner radius.
        /// </summary>
        private static (GeoPoint, GeoVector, double, double, double) Rectangle(
            RalveLin.GeoObject.ICurve[] pieces, GeoVector normal,
            double cornerRadius, GeoVector? alignedX = null)
        {
            // Exactly four lines, plus either no arcs or four quarter-circle arcs with a sweep of
            // π/2 within 1e-7, are allowed, and nothing else.
            var lines = pieces.OfType<RalveLin.GeoObject.Line>().ToArray();
            var arcs = pieces.OfType<RalveLin.GeoObject.Ellipse>().ToArray();
            if (lines.Length != 4 || (arcs.Length != 0 && arcs.Length != 4) || pieces.Length != lines.Length + arcs.Length
                || arcs.Any(e => !e.IsCircle || Math.Abs(Math.Abs(e.SweepParameter) - Math.PI / 2) > 1e-7)) throw Invalid();
            var x = alignedX ?? (lines[0].EndPoint - lines[0].StartPoint).Normalized;
            GeoVector y = (normal ^ x).Normalized;
            var pts = lines.SelectMany(c => new[] { c.StartPoint, c.EndPoint }).ToArray();
            // The lexicographically smallest endpoint serves only as a reference point. Extents
            // measured from it along x and y give the width, the depth and the centre.
            GeoPoint origin = pts.OrderBy(p => p.x).ThenBy(p => p.y).ThenBy(p => p.z).First();
            double minX = pts.Min(p => (p - origin) * x), maxX = pts.Max(p => (p - origin) * x);
            double minY = pts.Min(p => (p - origin) * y), maxY = pts.Max(p => (p - origin) * y);
            double width = maxX - minX, depth = maxY - minY;
            GeoPoint center = origin + (minX + maxX) / 2 * x + (minY + maxY) / 2 * y;
            double radius = arcs.Length == 0 ? cornerRadius : arcs[0].Radius;
            // The radius must be finite, non-negative and smaller than half the shorter side minus
            // 1e-6, so a straight segment remains on every side.
            if (!double.IsFinite(radius) || radius < 0 || radius >= Math.Min(width, depth) / 2 - 1e-6) throw Invalid();
            var sides = new HashSet<int>();
            // Each line must run along x or y at half the depth or width from the centre, with a
            // length equal to that side minus twice the arc radius, and it must take a side not
            // already used. For width 80, depth 60 and radius 5, the lines along x are 70 long and
            // those along y are 50.
            foreach (var line in lines)
            {
                var d = (line.EndPoint - line.StartPoint).Normalized;
                GeoVector rel = line.PointAt(.5) - center;
                bool vertical = (d ^ x).Length < 1e-8 && Math.Abs(Math.Abs(rel * y) - depth / 2) < 1e-6;
                bool horizontal = (d ^ y).Length < 1e-8 && Math.Abs(Math.Abs(rel * x) - width / 2) < 1e-6;
                double arc = arcs.Length == 0 ? 0 : radius;
                if (!(vertical || horizontal)
                    || Math.Abs(line.Length - (vertical ? width : depth) + 2 * arc) > 1e-6
                    || !sides.Add(vertical ? rel * y > 0 ? 0 : 1 : rel * x > 0 ? 2 : 3)) throw Invalid();
            }
            // Each arc needs the common radius and a centre at (±(width/2 − r), ±(depth/2 − r)),
            // which is (±35, ±25) for the example above. Five sampled points must stay in the
            // centre's quadrant and outside the inner rectangle, so the arc bulges outward.
            foreach (var arc in arcs)
            {
                GeoVector rel = arc.Center - center;
                if (Math.Abs(arc.Radius - radius) > 1e-6 || Math.Abs(Math.Abs(rel * x) - (width / 2 - radius)) > 1e-6 || Math.Abs(Math.Abs(rel * y) - (depth / 2 - radius)) > 1e-6) throw Invalid();
                for (int i = 0; i <= 4; i++)
                {
                    var p = arc.PointAt(i / 4.0) - center;
                    if (p * x * (rel * x) < 0 || p * y * (rel * y) < 0 || Math.Abs(p * x) < width / 2 - radius - 1e-6 || Math.Abs(p * y) < depth / 2 - radius - 1e-6) throw Invalid();
                }
            }
            return (center, x, width, depth, radius);
        }

        /// <summary>
        /// The top rectangle uses cornerRadius as well.
        /// </summary>
        public static RalveLin.SheetMetal.SheetMetalRollData FromProfiles(
            RalveLin.GeoObject.ICurve first, RalveLin.GeoObject.ICurve second,
            double cornerRadius, double gap, int formingMode = 1, int segments = 32)
        {
            return FromProfiles(first, second, cornerRadius, gap, formingMode, segments, null);
        }

        public static RalveLin.SheetMetal.SheetMetalRollData FromProfiles(
            RalveLin.GeoObject.ICurve first, RalveLin.GeoObject.ICurve second,
            double cornerRadius, double gap, int formingMode, int segments,
            double? topCornerRadius)
        {
            var a = Pieces(first); var b = Pieces(second);
            var c = Circle(a); var d = Circle(b);
            // A circle given only as the first profile is swapped to the second. This gives kind 1
            // for two circles, kind 2 for rectangle to circle and kind 3 for two rectangles.
            if (c != null && d == null)
            {
                var old = a; a = b; b = old;
                d = c; c = null;
                var oldCurve = first; first = second; second = oldCurve;
            }
            Plane p = first.GetPlane();
            GeoVector normal = p.Normal.Normalized;
            // The profile planes must be parallel, in either orientation.
            if ((normal ^ second.GetPlane().Normal.Normalized).Length > 1e-8) throw Invalid();
            // A circular side keeps these width, depth and corner values, and a rectangular side
            // gets radius 30 below.
            double bottomWidth = 80, bottomDepth = 60, cornerRadius0 = 0,
                topWidth = 50, topDepth = 40, topCornerRadius0 = 0;
            GeoPoint bottomCenter, topCenter;
            GeoVector axisX;
            // A circular bottom takes its X axis from the first profile's plane.
            if (c != null)
            {
                bottomCenter = c.Center;
                axisX = p.DirectionX.Normalized;
            }
            else
            {
                var r = Rectangle(a, normal, cornerRadius);
                bottomCenter = r.Item1;
                axisX = r.Item2;
                bottomWidth = r.Item3;
                bottomDepth = r.Item4;
                cornerRadius0 = r.Item5;
            }
            if (d != null) topCenter = d.Center;
            else
            {
                // The top rectangle is measured along the bottom's X axis, so a top rectangle
                // turned relative to it throws.
                var r = Rectangle(b, normal,
                    topCornerRadius ?? cornerRadius, axisX);
                topCenter = r.Item1;
                topWidth = r.Item3;
                topDepth = r.Item4;
                topCornerRadius0 = r.Item5;
            }
            var vector = topCenter - bottomCenter;
            // The normal is flipped to point from bottom to top, so Height is not negative. axisY
            // = normal × axisX then makes X, Y and the normal a right-handed frame.
            if (vector * normal < 0) normal = -normal;
            GeoVector axisY = normal ^ axisX;
            var result = new RalveLin.SheetMetal.SheetMetalRollData
            {
                LoftKind = c != null ? 1
                    : d != null ? 2
                    : 3,
                FormingMode = formingMode,
                BottomRadius = c?.Radius ?? 30,
                TopRadius = d?.Radius ?? 30,
                BottomWidth = bottomWidth, BottomDepth = bottomDepth, CornerRadius = cornerRadius0,
                TopWidth = topWidth, TopDepth = topDepth, TopCornerRadius = topCornerRadius0,
                Height = vector * normal, OffsetX = vector * axisX, OffsetY = vector * axisY,
                SeamGap = gap, Segments = segments,
                Origin = RalveLin.SheetMetal.SheetMetalBend.Pack(bottomCenter),
                X = RalveLin.SheetMetal.SheetMetalBend.Pack(axisX),
                Y = RalveLin.SheetMetal.SheetMetalBend.Pack(axisY),
                Z = RalveLin.SheetMetal.SheetMetalBend.Pack(normal)
            };
            result.Validate();
            return result;
        }
    }
}
