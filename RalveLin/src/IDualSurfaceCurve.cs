using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A 3D curve on two surfaces (their intersection) with its 2D curve on each.
    /// </summary>
    public interface IDualSurfaceCurve
    {
        ICurve Curve3D { get; }
        ISurface Surface1 { get; }
        ICurve2D Curve2D1 { get; }
        ISurface Surface2 { get; }
        ICurve2D Curve2D2 { get; }
        /// <summary>
        /// The 2D curve on <paramref name="surface"/> (one of the two surfaces), null for another surface.
        /// </summary>
        ICurve2D GetCurveOnSurface(ISurface surface);
    }
}
