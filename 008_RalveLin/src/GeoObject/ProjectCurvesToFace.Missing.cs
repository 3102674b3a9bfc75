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
      throw new NotImplementedException();
    }
  }
}
