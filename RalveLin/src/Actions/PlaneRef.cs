using System;
using System.Collections.Generic;

namespace RalveLin.Actions
{
    /// <summary>
    /// Helpers with planes through points.
    /// </summary>
    public static class PlaneRef
    {
        /// <summary>The plane through all points (within precision); false if they are not coplanar or all on a line.</summary>
        public static bool FindCommonPlane(IList<GeoPoint> points, out Plane plane)
        {
            plane = Plane.XYPlane;
            if (points == null || points.Count < 3) return false;
            GeoPoint[] array = new GeoPoint[points.Count];
            points.CopyTo(array, 0);
            Plane found = Plane.FromPoints(array, out double maxDistance, out bool isLinear);
            if (isLinear || !(maxDistance <= Precision.eps * Math.Max(1.0, new BoundingCube(array).Size))) return false;
            plane = found;
            return true;
        }
    }
}
