using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Distances of moved/copied surface features measured on the face they sit on.
    /// </summary>
    public static class FacePlacementDistance
    {
        /// <summary>Projects <paramref name="point"/> onto the face; false if it can't.</summary>
        public static bool TryProject(Face face, GeoPoint point, out GeoPoint projected)
        {
            throw new NotImplementedException();
        }

        /// <summary>The distance on the face from the base point to the target in the given direction.</summary>
        public static double Measure(Face face, GeoPoint basePoint, GeoPoint target, GeoVector direction)
        {
            throw new NotImplementedException();
        }

        /// <summary>The point on the face at <paramref name="distance"/> from the base point in the direction.</summary>
        public static bool TryTarget(Face face, GeoPoint basePoint, double distance, ref GeoVector direction, out GeoPoint target)
        {
            throw new NotImplementedException();
        }
    }
}
