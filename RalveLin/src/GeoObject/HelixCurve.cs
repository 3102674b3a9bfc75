using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Makes helices (coils) as smooth curves: a cubic BSpline through points of the helix.
    /// </summary>
    public static class HelixCurve
    {
        /// <summary>
        /// The helix around the normal of <paramref name="plane"/> through <paramref name="center"/>, starting in the
        /// direction of the plane's x axis. The radius changes evenly from <paramref name="baseRadius"/> to
        /// <paramref name="topRadius"/> while the helix rises by <paramref name="height"/> (negative: against the normal) in
        /// <paramref name="turns"/> turns, counter-clockwise about the normal (or <paramref name="clockwise"/>). The curve
        /// interpolates <paramref name="segmentsPerTurn"/> points per turn. Returns null when no smooth curve could be made,
        /// unless <paramref name="polylineFallback"/> allows the polyline through the points instead.
        /// </summary>
        public static ICurve Create(GeoPoint center, Plane plane, double baseRadius, double topRadius, double height, double turns,
            int segmentsPerTurn, bool clockwise, bool polylineFallback)
        {
            if (!(turns > 0.0) || segmentsPerTurn < 3 || baseRadius < 0.0 || topRadius < 0.0 || !double.IsFinite(height) || Math.Abs(height) <= Precision.eps) return null;
            int count = Math.Max(4, (int)Math.Ceiling(turns * segmentsPerTurn)) + 1;
            GeoVector x = plane.DirectionX.Normalized, y = plane.DirectionY.Normalized, n = plane.Normal.Normalized;
            double sense = clockwise ? -1.0 : 1.0;
            GeoPoint[] points = new GeoPoint[count];
            for (int i = 0; i < count; i++)
            {
                double t = (double)i / (count - 1);
                double angle = sense * 2.0 * Math.PI * turns * t;
                double r = baseRadius + (topRadius - baseRadius) * t;
                points[i] = center + r * (Math.Cos(angle) * x + Math.Sin(angle) * y) + height * t * n;
            }
            try
            {
                BSpline spline = BSpline.Construct();
                if (spline.ThroughPoints(points, 3, false)) return spline;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is ApplicationException)
            {
            }
            if (!polylineFallback) return null;
            Polyline polyline = Polyline.Construct();
            polyline.SetPoints(points, false);
            return polyline;
        }
    }
}
