/*
 * Builds a structured triangle mesh for a planar face whose outer border is made only of straight
 * segments that together form a rectangle, and returns false so another mesher can be used for any
 * other face. TryCreate projects each segment into a local frame aligned with the first segment
 * and sorts the segments onto the four rectangle sides. It then merges the break points of
 * opposite sides into grid lines, subdivides them with Divide, and emits two triangles per cell.
 * Boundary edges keep the 1-based index of the border curve that the edge came from, and the mesh
 * is then refined and converted.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Analysis;

public static class AnalysisRectangleMesher
{
    /// <summary>
    /// One projected border piece; Group is the 1-based index of the border curve it came from,
    /// shared by every sub-curve of that curve.
    /// </summary>
    readonly record struct Segment(GeoPoint2D A, GeoPoint2D B, int Group);
    readonly record struct Interval(double Low, double High, int Group);

    public static bool TryCreate(Face face, Plane plane, AnalysisSettings settings,
        out AnalysisMesh? mesh)
    {
        mesh = null;
        // Only hole-free plane faces qualify, and only when rectangle pairing is enabled.
        if (!settings.PairRectangles || face.Surface is not PlaneSurface ||
            face.Area.Holes.Length != 0) return false;
        settings.Validate();
        List<Segment> segments = []; Border border = face.Area.Outline;
        for (int index = 0; index < border.Count; index++)
            foreach (ICurve2D curve in Parts(border[index]))
            {
                // Any arc or spline rules out a rectangle, so the whole attempt fails.
                if (curve is not Line2D) return false;
                GeoPoint2D A = plane.Project(face.Surface.PointAt(curve.StartPoint));
                GeoPoint2D B = plane.Project(face.Surface.PointAt(curve.EndPoint));
                // The sum is non-finite whenever any coordinate is NaN or infinite, so one test
                // covers all four.
                if (!double.IsFinite(A.x + A.y + B.x + B.y) || (B - A).Length <= 0) return false;
                segments.Add(new(A, B, index + 1));
            }
        // A rectangle needs at least one segment per side; fewer can never pass the side coverage
        // checks below.
        if (segments.Count < 4) return false;
        // The local frame takes its x axis u from the first segment and its y axis v from u turned
        // by +90 degrees, so the rectangle's edges become axis-aligned if the face really is a
        // rectangle.
        GeoPoint2D origin = segments[0].A; GeoVector2D u = segments[0].B - origin;
        double length = u.Length; u = new(u.x / length, u.y / length);
        GeoVector2D v = new(-u.y, u.x);
        GeoPoint2D Local(GeoPoint2D p)
        {
            GeoVector2D value = p - origin; return new(value.x * u.x + value.y * u.y, value.x * v.x + value.y * v.y);
        }
        Segment[] local = segments.Select(s => new Segment(Local(s.A), Local(s.B), s.Group)).ToArray();
        GeoPoint2D[] points = local.SelectMany(s => new[] { s.A, s.B }).ToArray();
        double minX = points.Min(p => p.x), maxX = points.Max(p => p.x);
        double minY = points.Min(p => p.y), maxY = points.Max(p => p.y);
        double width = maxX - minX, height = maxY - minY;
        // Tolerance scales with the larger extent but never drops below 1E-10, e.g. 1E-9 for a 10
        // by 4 rectangle.
        double tolerance = 1E-10 * Math.Max(1, Math.Max(width, height));
        if (width <= tolerance || height <= tolerance) return false;
        List<Interval>[] sides = Enumerable.Range(0, 4).Select(_ => new List<Interval>()).ToArray();
        foreach (Segment segment in local)
        {
            int side;
            // Sides are numbered 0 bottom, 1 right, 2 top, 3 left; a segment with both ends off
            // every bounding line is diagonal or inset, so the face is rejected.
            if (Math.Abs(segment.A.y - minY) <= tolerance && Math.Abs(segment.B.y - minY) <= tolerance) side = 0;
            else if (Math.Abs(segment.A.x - maxX) <= tolerance && Math.Abs(segment.B.x - maxX) <= tolerance) side = 1;
            else if (Math.Abs(segment.A.y - maxY) <= tolerance && Math.Abs(segment.B.y - maxY) <= tolerance) side = 2;
            else if (Math.Abs(segment.A.x - minX) <= tolerance && Math.Abs(segment.B.x - minX) <= tolerance) side = 3;
            else return false;
            // Even sides are measured along x, odd sides along y.
            double a = side % 2 == 0 ? segment.A.x : segment.A.y, b = side % 2 == 0 ? segment.B.x : segment.B.y;
            if (Math.Abs(b - a) <= tolerance) return false;
            sides[side].Add(new(Math.Min(a, b), Math.Max(a, b), segment.Group));
        }
        for (int side = 0; side < 4; side++)
        {
            sides[side].Sort((a, b) => a.Low.CompareTo(b.Low));
            double expected = side % 2 == 0 ? minX : minY;
            foreach (Interval interval in sides[side])
            {
                // After sorting, each side's intervals must chain without gap or overlap from min
                // to max; for example, [0,2] then [2,5] on a 5-wide bottom passes, while [0,2]
                // then [3,5] fails.
                if (Math.Abs(interval.Low - expected) > tolerance) return false;
                expected = interval.High;
            }
            if (Math.Abs(expected - (side % 2 == 0 ? maxX : maxY)) > tolerance) return false;
        }
        // Merges the interval ends of two opposite sides into one sorted list, dropping values
        // within tolerance of the previous one, so grid lines hit every segment end on both sides.
        double[] Breakpoints(int first, int second)
        {
            List<double> values = [];
            foreach (double value in sides[first].Concat(sides[second])
                         .SelectMany(i => new[] { i.Low, i.High }).OrderBy(d => d))
                if (values.Count == 0 || value - values[^1] > tolerance) values.Add(value);
            return values.ToArray();
        }
        double[] x = Breakpoints(0, 2), y = Breakpoints(1, 3);
        double minimumInterval = Math.Min(
            x.Zip(x.Skip(1), (a, b) => b - a).Min(),
            y.Zip(y.Skip(1), (a, b) => b - a).Min());
        // The step is at most a third of MeshSize and half the shortest break-point gap, so each
        // gap gets at least two cells.
        double step = Math.Min(settings.MeshSize / 3, minimumInterval / 2);
        double[]? xValues = Divide(x, step), yValues = Divide(y, step);
        if (xValues is null || yValues is null) return false;
        int nx = xValues.Length - 1, ny = yValues.Length - 1;
        // Rough count of nodes after the later refinement; meshes that would grow too large are
        // rejected up front.
        long estimatedNodes = (long)nx * ny * 12 + (long)nx * 4 + (long)ny * 4 + 1;
        if (estimatedNodes * 2 > 180_000) return false;
        double[][] nodes = new double[(nx + 1) * (ny + 1)][];
        int Local2(int xi, int yi) => yi * (nx + 1) + xi;
        // Nodes are mapped back to plane coordinates through origin + x·u + y·v, with z set to 0.
        for (int yi = 0; yi <= ny; yi++) for (int xi = 0; xi <= nx; xi++)
                nodes[Local2(xi, yi)] = [origin.x + xValues[xi] * u.x + yValues[yi] * v.x,
                                           origin.y + xValues[xi] * u.y + yValues[yi] * v.y, 0];
        List<int[]> triangles = new(2 * nx * ny);
        for (int yi = 0; yi < ny; yi++) for (int xi = 0; xi < nx; xi++)
            {
                int a = Local2(xi, yi), b = Local2(xi + 1, yi), c = Local2(xi + 1, yi + 1), d = Local2(xi, yi + 1);
                // Each cell is split along its a–c diagonal; both triangles run counter-clockwise
                // in the local frame.
                triangles.Add([a, b, c]); triangles.Add([a, c, d]);
            }
        // Binary search over a side's sorted intervals for the one containing the coordinate,
        // returning its group.
        int Group(int side, double coordinate)
        {
            List<Interval> intervals = sides[side];
            int left = 0, right = intervals.Count - 1;
            while (left <= right)
            {
                int middle = (left + right) / 2; Interval interval = intervals[middle];
                if (coordinate < interval.Low) right = middle - 1;
                else if (coordinate > interval.High) left = middle + 1;
                else return interval.Group;
            }
            // Reached only when the coordinate lies in no interval of that side.
            throw new InvalidOperationException("長方形の境界番号を対応付けできませんでした。");
        }
        List<AnalysisBoundary> boundaries = new(2 * (nx + ny));
        // Boundary edges are ordered bottom left to right, top right to left, right upward and
        // left downward, so they follow the outline counter-clockwise; each edge takes the group
        // at its midpoint.
        for (int xi = 0; xi < nx; xi++)
        {
            double midpoint = (xValues[xi] + xValues[xi + 1]) / 2;
            boundaries.Add(new AnalysisBoundary { Group = Group(0, midpoint), Nodes = [Local2(xi, 0), Local2(xi + 1, 0)] });
            boundaries.Add(new AnalysisBoundary { Group = Group(2, midpoint), Nodes = [Local2(xi + 1, ny), Local2(xi, ny)] });
        }
        for (int yi = 0; yi < ny; yi++)
        {
            double midpoint = (yValues[yi] + yValues[yi + 1]) / 2;
            boundaries.Add(new AnalysisBoundary { Group = Group(1, midpoint), Nodes = [Local2(nx, yi), Local2(nx, yi + 1)] });
            boundaries.Add(new AnalysisBoundary { Group = Group(3, midpoint), Nodes = [Local2(0, yi + 1), Local2(0, yi)] });
        }
        var refined = AnalysisMeshRefinement.Refine(nodes, triangles.ToArray(), boundaries.ToArray(),
            settings.LocalRefinements);
        mesh = AnalysisMeshConversion.Convert(2, refined.Item1, refined.Item2, refined.Item3, true);
        mesh.UsesRectangularGrid = true;
        return true;
    }

    static double[]? Divide(double[] anchors, double step)
    {
        // Splits each anchor gap into equal parts no longer than step; with anchors [0,2,5] and
        // step 0.5 it yields 4 and 6 parts, or 11 values in total.
        List<double> values = [anchors[0]];
        for (int interval = 0; interval < anchors.Length - 1; interval++)
        {
            double divisionCount = Math.Max(1, Math.Ceiling(
                (anchors[interval + 1] - anchors[interval]) / step - 1E-10));
            // An infinite count, from a zero step, or more than 45,000 values per axis aborts the
            // mesh.
            if (!double.IsFinite(divisionCount) || divisionCount + values.Count > 45_000) return null;
            for (int division = 1; division <= (int)divisionCount; division++)
                values.Add(division == (int)divisionCount ? anchors[interval + 1]
                    : anchors[interval] + (anchors[interval + 1] - anchors[interval]) * division / divisionCount);
        }
        return values.ToArray();
    }

    /// <summary>
    /// Recursively flattens paths and polylines into their leaf curves; any other curve is returned
    /// as it is.
    /// </summary>
    static IEnumerable<ICurve2D> Parts(ICurve2D curve)
    {
        ICurve2D[]? parts = curve is Path2D path ? path.SubCurves
            : curve is Polyline2D polyline ? polyline.GetSubCurves() : null;
        if (parts is null) { yield return curve; yield break; }
        foreach (ICurve2D part in parts)
            foreach (ICurve2D nested in Parts(part)) yield return nested;
    }
}
