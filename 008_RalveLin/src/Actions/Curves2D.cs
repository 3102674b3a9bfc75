using System;

namespace RalveLin.Actions
{
    /// <summary>
    /// Constructions with 2D curves for the draft line action.
    /// </summary>
    public static class Curves2D
    {
        /// <summary>The lines tangent to both curves, as pairs of points (on the first, on the second),
        /// sorted by their nearness to the pick points.</summary>
        public static GeoPoint2D[] TangentLines(ICurve2D curve1, ICurve2D curve2, GeoPoint2D pick1, GeoPoint2D pick2)
        {
            throw new NotImplementedException();
        }
    }
}
