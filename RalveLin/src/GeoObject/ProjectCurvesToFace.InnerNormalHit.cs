using System;

namespace RalveLin.GeoObject
{
  public static partial class ProjectCurvesToFace
  {
    /// <summary>
    /// Casts a ray from the inner point of <paramref name="source"/> along its surface normal (inward
    /// for a negative <paramref name="sign"/>) onto <paramref name="candidate"/>; gives the uv of the hit
    /// on the candidate and its depth (distance along the ray).
    /// </summary>
    private static bool TryInnerNormalHit(Face source, Face candidate, GeoPoint2D innerPoint, int sign, double precision,
      out GeoPoint2D hitUv, out double hitDepth)
    {
      hitUv = GeoPoint2D.Origin;
      hitDepth = double.MaxValue;
      GeoPoint start = source.Surface.PointAt(innerPoint);
      GeoVector direction = (sign < 0 ? -1.0 : 1.0) * source.Surface.GetNormal(innerPoint).Normalized;
      // the nearest hit in front of the start point (a hit on the source itself, at depth 0, is left out)
      foreach (GeoPoint hit in candidate.GetLineIntersection(start, direction))
      {
        double depth = (hit - start) * direction;
        if (depth <= precision || depth >= hitDepth) continue;
        hitDepth = depth;
        hitUv = candidate.Surface.PositionOf(hit);
      }
      return hitDepth < double.MaxValue;
    }
  }
}
