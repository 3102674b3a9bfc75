/*
 * Computes area, centroid, second moments, principal axes and extreme fiber distances of a planar
 * section from its boundary curves. Calculate takes one face or builds one from the selection,
 * then maps boundary points into the plane's 2D axes measured from the outline's first point. Six
 * Green's-theorem line integrals are evaluated on each elementary curve with adaptively refined
 * Gauss quadrature. The outline adds and holes subtract; the same mapping produces drawing loops
 * centered on the centroid and the fiber search along the principal directions.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Analysis;

/// <summary>
/// Cx and Cy are in plane coordinates, Ix, Iy and Ixy are about the centroid, I1 and I2 are the
/// principal values with I1 ≥ I2, Angle is in radians, and Loops are centered on the centroid.
/// </summary>
public sealed class BeamSectionProperties
{
    public double Area { get; set; }
    public double Cx { get; set; }
    public double Cy { get; set; }
    public double Ix { get; set; }
    public double Iy { get; set; }
    public double Ixy { get; set; }
    public double I1 { get; set; }
    public double I2 { get; set; }
    public double Angle { get; set; }
    public double[] MajorFibers { get; set; } = null!;
    public double[] MinorFibers { get; set; } = null!;
    /// <summary>向きは断面座標系の重心座標で、[最小／最大]の順。</summary>
    public double[] Fibers(bool major) => major ? MajorFibers : MinorFibers;
    public double[][][] Loops { get; set; } = [];
}

/// <summary>輪郭を5点Gaussで積分し、穴は輪郭の向きに関係なく減算する。</summary>
public static class BeamSectionCalculation
{
    public static BeamSectionProperties Calculate(IGeoObject[] selected, CancellationToken token = default)
    {
        if (selected is null || selected.Length == 0) throw new ArgumentException("CADで断面の外周と穴を選択してください。");
        // A single selected face is cloned so the caller's object is not modified; otherwise the
        // selected curves are built into a planar region.
        Face face = selected.Length == 1 && selected[0] is Face existing ? (Face)existing.Clone() : AnalysisSimplify2D.CreatePlanarRegion(selected, token);
        if (face.Surface is not PlaneSurface)
            throw new ArgumentException("断面は平面の閉じた輪郭または平面の面を指定してください。");
        var plane = AnalysisPlane.FromGeometry(((PlaneSurface)face.Surface).Plane);
        var loops = new[] { face.Area.Outline }.Concat(face.Area.Holes).ToArray();
        var uvOrigin = loops[0].Segments[0].StartPoint;
        var origin = face.Surface.PointAt(uvOrigin);
        var o = plane.Project(origin);
        // du and dv are the 3D steps of one unit in u and v; their components on the plane axes
        // form the linear map used by Local.
        var du = face.Surface.PointAt(uvOrigin + GeoVector2D.XAxis) - origin;
        var dv = face.Surface.PointAt(uvOrigin + GeoVector2D.YAxis) - origin;
        var x = new GeoVector2D(du * plane.DirectionX, du * plane.DirectionY);
        var y = new GeoVector2D(dv * plane.DirectionX, dv * plane.DirectionY);
        GeoPoint2D Local(GeoPoint2D p) => new((p.x - uvOrigin.x) * x.x + (p.y - uvOrigin.y) * y.x,
            (p.x - uvOrigin.x) * x.y + (p.y - uvOrigin.y) * y.y);
        GeoVector2D LocalVector(GeoVector2D d) => new(d.x * x.x + d.y * y.x, d.x * x.y + d.y * y.y);
        var loopDrawingCoordinates = new List<double[][]>();
        var total = new double[6];
        // Paths and polylines are split into elementary curves so each one is integrated over its
        // own parameter.
        var curves = loops.Select(b => b.Segments.SelectMany(Flatten).ToArray()).ToArray();
        for (int loopIndex = 0; loopIndex < curves.Length; loopIndex++)
        {
            double[] raw = new double[6];
            var drawing = new List<double[]>();
            foreach (var curve in curves[loopIndex])
            {
                token.ThrowIfCancellationRequested();
                double[]? previous = null, current = null;
                bool converged = false;
                // Intervals double from 8 up to 1024 until all six integrals change by at most
                // 1e-10 relative to max(1,|value|), so at least two passes always run.
                for (int intervals = 8; intervals <= 1024; intervals *= 2)
                {
                    current = new double[6];
                    for (int span = 0; span < intervals; span++)
                        for (int k = 0; k < 5; k++)
                        {
                            // Maps Gauss node k from [-1,1] onto the span's slice of the curve
                            // parameter; the weight over 2·intervals is the matching Jacobian.
                            double t = (span + (1 + Nodes[k]) / 2) / intervals;
                            if (!curve.TryPointDeriv2At(t, out var p, out var d1, out _))
                                throw new ArgumentException("この曲線の断面積分を計算できません。円弧またはポリラインに変換してください。");
                            var q = Local(p); var qd = LocalVector(d1);
                            var w = Weights[k] / (2 * intervals); var px = q.x; var py = q.y;
                            // Area is ½∮(x dy − y dx); first moments are ½∮x²dy and −½∮y²dx; Ix is
                            // −⅓∮y³dx, Iy is ⅓∮x³dy, and Ixy is ½∮x²y dy.
                            current[0] += .5 * (px * qd.y - py * qd.x) * w;
                            current[1] += .5 * px * px * qd.y * w;
                            current[2] -= .5 * py * py * qd.x * w;
                            current[3] -= py * py * py * qd.x * w / 3;
                            current[4] += px * px * px * qd.y * w / 3;
                            current[5] += .5 * px * px * py * qd.y * w;
                        }
                    if (previous is not null && Enumerable.Range(0, 6).All(i => Math.Abs(current[i] - previous[i]) <= 1e-10 * Math.Max(1, Math.Abs(current[i])))) { converged = true; break; }
                    previous = current;
                }
                if (!converged) throw new ArgumentException("断面積分が収束しませんでした。輪郭を確認してください。");
                for (int i = 0; i < 6; i++) raw[i] += current![i];
                // Lines add only their start point and other curves 256 samples; each end point is
                // supplied by the next curve.
                int n = curve is Line2D ? 1 : 256;
                for (int i = 0; i < n; i++)
                {
                    var p = Local(curve.PointAt(i / (double)n));
                    drawing.Add([p.x, p.y]);
                }
            }
            // Multiplying by the loop's own area sign makes the outline positive and each hole
            // negative, whatever their direction. A loop with zero raw area gets sign 0 and drops
            // out.
            double sign = (loopIndex == 0 ? 1 : -1) * Math.Sign(raw[0]);
            for (int i = 0; i < 6; i++) total[i] += sign * raw[i];
            loopDrawingCoordinates.Add(drawing.ToArray());
        }
        double area = total[0];
        if (!double.IsFinite(area) || area <= 1e-10) throw new ArgumentException("断面積が0または不正です。");
        double cx = total[1] / area, cy = total[2] / area;
        // The parallel-axis theorem moves origin-based moments to the centroid, and the centroid
        // is reported shifted by the projected origin o.
        double ix = total[3] - area * cy * cy, iy = total[4] - area * cx * cx, ixy = total[5] - area * cx * cy;
        // Mohr's circle: principal values are average ± radius. Example: Ix 3, Iy 1 and Ixy 0 give
        // radius 1, I1 3, I2 1 and Angle 0.
        double radius = Math.Sqrt((ix - iy) * (ix - iy) / 4 + ixy * ixy);
        double average = (ix + iy) / 2;
        var result = new BeamSectionProperties {
            Area = area, Cx = cx + o.x, Cy = cy + o.y,
            Ix = ix, Iy = iy, Ixy = ixy, I1 = average + radius, I2 = average - radius,
            Angle = .5 * Math.Atan2(-2 * ixy, ix - iy)
        };
        if (!double.IsFinite(result.I1) || result.I2 <= 0)
            throw new ArgumentException("断面二次モーメントが不正です。輪郭を確認してください。");
        result.Loops = loopDrawingCoordinates.Select(CenterLoop).ToArray();
        result.MajorFibers = FiberRange(result.Angle);
        result.MinorFibers = FiberRange(result.Angle + Math.PI / 2);
        return result;

        double[][] CenterLoop(double[][] loop) => loop.Select(CenterPoint).ToArray();
        double[] CenterPoint(double[] p) => [p[0] - cx, p[1] - cy];
        // Returns the minimum and maximum of the coordinate perpendicular to direction angle,
        // measured from the centroid over the outline curves only. Each curve is sampled at 257
        // points, and every local extreme is refined by 48 ternary-search steps, which shrinks the
        // bracket to about 3.5e-9 of its width.
        double[] FiberRange(double angle)
        {
            var min = double.PositiveInfinity; var max = double.NegativeInfinity;
            double sn = Math.Sin(angle), cs = Math.Cos(angle);
            double Projection(ICurve2D segment, double t)
            {
                var p = Local(segment.PointAt(t));
                return -(p.x - cx) * sn + (p.y - cy) * cs;
            }
            foreach (var curve in curves[0])
            {
                const int divisions = 256;
                double function(int i) => Projection(curve, i / (double)divisions);
                var sampled = Enumerable.Range(0, divisions + 1).Select(function).ToArray();
                min = Math.Min(min, sampled.Min()); max = Math.Max(max, sampled.Max());
                for (int i = 1; i < divisions; i++)
                    if (sampled[i] >= sampled[i - 1] && sampled[i] >= sampled[i + 1] ||
                        sampled[i] <= sampled[i - 1] && sampled[i] <= sampled[i + 1])
                    {
                        // Three equal samples give no bracket to refine, so they are skipped.
                        if (sampled[i] == sampled[i - 1] && sampled[i] == sampled[i + 1]) continue;
                        double a = (i - 1) / (double)divisions, b = (i + 1) / (double)divisions;
                        // The sign turns a minimum into a maximum, so the same ternary search
                        // handles both.
                        int sign = sampled[i] >= sampled[i - 1] ? 1 : -1;
                        double value(double t) => sign * Projection(curve, t);
                        for (int iter = 0; iter < 48; iter++) { double t0=a+(b-a)/3,t1=b-(b-a)/3;if(value(t0)<value(t1))a=t0;else b=t1; }
                        double extreme=Projection(curve,(a+b)/2);min=Math.Min(min,extreme);max=Math.Max(max,extreme);
                    }
            }
            return [min, max];
        }
    }

    /// <summary>
    /// Recursively expands paths and polylines until only curves of other types remain.
    /// </summary>
    private static IEnumerable<ICurve2D> Flatten(ICurve2D curve)
    {
        if (curve is Path2D p) return p.SubCurves.SelectMany(Flatten);
        if (curve is Polyline2D poly) return poly.GetSubCurves().SelectMany(Flatten);
        return [curve];
    }

    /// <summary>
    /// Five-point Gauss–Legendre abscissae and weights on [-1,1], exact for polynomials up to
    /// degree 9.
    /// </summary>
    private static readonly double[] Nodes = [-0.906179845938664, -0.538469310105683, 0, 0.538469310105683, 0.906179845938664];
    private static readonly double[] Weights = [0.236926885056189, 0.478628670499366, 0.568888888888889, 0.478628670499366, 0.236926885056189];
}
