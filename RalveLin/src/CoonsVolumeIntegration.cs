/*
 * Computes one face's contribution to an enclosed volume by the divergence theorem, integrating
 * position·(Pu×Pv)/3 over the face's parameter rectangle. TryGetVolume accepts only hole-free
 * Coons faces bounded by lines or elliptic arcs. TryRectangle checks that the trimmed domain is
 * the full axis-aligned rectangle and gets its orientation. Integrate then compares 8-node and
 * 4-node estimates from Quadrature and splits into quadrants until they agree.
 */
using System;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin;

internal static class CoonsVolumeIntegration
{
    /// <summary>
    /// Symmetric nodes on [-1, 1], paired by index with Weights4 (which sum to 2); Quadrature maps
    /// them into each cell.
    /// </summary>
    private static readonly double[] Nodes4 =
    [
        -0.8611363115940526, -0.3399810435848563, 0.3399810435848563, 0.8611363115940526
    ];

    private static readonly double[] Weights4 =
    [
        0.3478548451374538, 0.6521451548625461, 0.6521451548625461, 0.3478548451374538
    ];

    private static readonly double[] Nodes8 =
    [
        -0.9602898564975363, -0.7966664774136267, -0.5255324099163290, -0.1834346424956498,
        0.1834346424956498, 0.5255324099163290, 0.7966664774136267, 0.9602898564975363
    ];

    private static readonly double[] Weights8 =
    [
        0.1012285362903763, 0.2223810344533745, 0.3137066458778873, 0.3626837833783620,
        0.3626837833783620, 0.3137066458778873, 0.2223810344533745, 0.1012285362903763
    ];

    internal static bool TryGetVolume(Face face, out double volume)
    {
        volume = 0.0;
        // Only an untrimmed-by-holes Coons patch qualifies; anything else reports false with
        // volume 0.
        if (face?.Surface is not CoonsBoundarySurface surface || face.HoleCount != 0)
            return false;
        try
        {
            // The trimmed domain must be exactly its bounding rectangle, or integrating over that
            // rectangle would include or omit area.
            if (!TryRectangle(face, out var area, out var orientation))
                return false;
            var boundaries = new ICurve[4];
            surface.GetBoundaryClones(out boundaries[0], out boundaries[1], out boundaries[2], out boundaries[3]);
            for (int i = 0; i < boundaries.Length; ++i)
            {
                // A surface curve whose center line is straight is replaced by that Line, so it
                // passes the type check below.
                if (boundaries[i] is SurfaceCurve surfaceCurve && surfaceCurve.TryGetCenterLineLine(out Line line))
                    boundaries[i] = line;
                // Any boundary other than a line or an ellipse arc with a finite sweep of at most
                // one full turn rejects the face.
                if (boundaries[i] is not Line && (!(boundaries[i] is Ellipse ellipse) ||
                                                  !double.IsFinite(ellipse.SweepParameter) || Math.Abs(ellipse.SweepParameter) > (Math.PI * 2.0)))
                    return false;
            }
            // The patch is rebuilt from the substituted boundaries, and the integrand is evaluated
            // on this copy rather than the original surface.
            CoonsBoundarySurface integrationSurface = new(boundaries[0], boundaries[1], boundaries[2], boundaries[3]);
            if (!Integrate(integrationSurface, area.Left, area.Right, area.Bottom, area.Top, 1e-11, 0, out double result))
                return false;
            // A clockwise outline in parameter space gives orientation −1 and flips the sign.
            volume = orientation * result;
            return double.IsFinite(volume);
        }
        catch
        {
            // Any exception during evaluation is reported as failure instead of propagating.
            return false;
        }
    }

    private static bool TryRectangle(Face face, out BoundingRect bounds, out double orientation)
    {
        // The extent must lie inside the unit square and have positive width and height.
        bounds = face.Area.GetExtent();
        orientation = 0.0;
        if (!double.IsFinite(bounds.Left) || !double.IsFinite(bounds.Right) || !double.IsFinite(bounds.Bottom) ||
            !double.IsFinite(bounds.Top) || bounds.Left < 0 || bounds.Right > 1 || bounds.Bottom < 0 ||
            bounds.Top > 1 || bounds.Width <= 0 || bounds.Height <= 0)
        {
            return false;
        }
        var outline = face.OutlineEdges;
        if (outline.Length < 4)
            return false;
        var curves = new ICurve2D[outline.Length];
        double signedArea = 0.0;
        for (int i = 0; i < outline.Length; ++i)
        {
            if (outline[i].Curve2D(face, curves) is not Line2D curve)
                return false;
            curves[i] = curve;
            var start = curve.StartPoint;
            var end = curve.EndPoint;
            if (!double.IsFinite(start.x) || !double.IsFinite(start.y) || !double.IsFinite(end.x) || !double.IsFinite(end.y))
                return false;
            // Each edge must run along the left/right or bottom/top side of the extent, within an
            // absolute 1e-10.
            bool vertical = Math.Abs(start.x - end.x) <= 1e-10 &&
                            (Math.Abs(start.x - bounds.Left) <= 1e-10 || Math.Abs(start.x - bounds.Right) <= 1e-10);
            bool horizontal = Math.Abs(start.y - end.y) <= 1e-10 &&
                              (Math.Abs(start.y - bounds.Bottom) <= 1e-10 || Math.Abs(start.y - bounds.Top) <= 1e-10);
            if (!vertical && !horizontal)
                return false;
            if (i > 0 && (start - curves[i - 1].EndPoint).Length > 1e-10)
                return false;
            // Shoelace term. For the counter-clockwise unit square (0,0)→(1,0)→(1,1)→(0,1), the
            // terms are 0, 0.5, 0.5 and 0, giving +1.
            signedArea += (start.x * end.y - end.x * start.y) / 2.0;
        }
        // The loop must close, and |signedArea| must equal width·height within a relative 1e-10,
        // so the edges trace the whole rectangle.
        if ((curves[0].StartPoint - curves[outline.Length - 1].EndPoint).Length > 1e-10 ||
            Math.Abs(Math.Abs(signedArea) - bounds.Width * bounds.Height) > 1e-10 * bounds.Width * bounds.Height)
        {
            return false;
        }
        orientation = Math.Sign(signedArea);
        return orientation != 0.0;
    }

    private static bool Integrate(CoonsBoundarySurface patch, double u0, double u1, double v0, double v1, double tolerance,
                                  int depth, out double result)
    {
        result = Quadrature(patch, u0, u1, v0, v1, Nodes8, Weights8);
        double coarse = Quadrature(patch, u0, u1, v0, v1, Nodes4, Weights4);
        if (!double.IsFinite(result) || !double.IsFinite(coarse))
            return false;
        // Mixed test: it is absolute near zero and relative for large results.
        if (Math.Abs(result - coarse) <= tolerance * (1.0 + Math.Abs(result)))
            return true;
        // At most five levels of splitting, so at most 4^5 = 1024 leaf cells; beyond that the
        // integral fails.
        if (depth >= 5)
            return false;
        // Each quadrant gets a quarter of the tolerance. A failure in any quadrant fails the whole
        // cell.
        double ua = (u0 + u1) / 2.0, vb = (v0 + v1) / 2.0;
        if (!Integrate(patch, u0, ua, v0, vb, tolerance / 4.0, depth + 1, out double a) ||
            !Integrate(patch, ua, u1, v0, vb, tolerance / 4.0, depth + 1, out double b) ||
            !Integrate(patch, u0, ua, vb, v1, tolerance / 4.0, depth + 1, out double c) ||
            !Integrate(patch, ua, u1, vb, v1, tolerance / 4.0, depth + 1, out double d))
            return false;
        result = a + b + c + d;
        return double.IsFinite(result);
    }

    private static double Quadrature(CoonsBoundarySurface patch, double u0, double u1, double v0, double v1,
                                    double[] nodes, double[] weights)
    {
        // m, n are the cell midpoints and a, b its half-widths; a·b is the Jacobian from [-1, 1]²
        // to the cell.
        double m = (u0 + u1) / 2.0, n = (v0 + v1) / 2.0, a = (u1 - u0) / 2.0, b = (v1 - v0) / 2.0;
        double sum = 0.0, comp = 0.0;
        for (int i = 0; i < nodes.Length; ++i)
        {
            for (int j = 0; j < nodes.Length; ++j)
            {
                patch.DerivationAt(new GeoPoint2D(m + a * nodes[i], n + b * nodes[j]), out var point, out var diffU, out var diffV);
                // (point − origin)·(diffU ^ diffV)/3 is the volume-flux integrand; subtracting
                // comp applies the Kahan correction.
                double term = (point - GeoPoint.Origin) * (diffU ^ diffV) * weights[i] * weights[j] * a * b / 3.0 - comp;
                double next = sum + term;
                // comp keeps the rounding error lost in adding term, so that the next iteration
                // can compensate for it.
                comp = next - sum - term;
                sum = next;
            }
        }
        return sum;
    }
}
