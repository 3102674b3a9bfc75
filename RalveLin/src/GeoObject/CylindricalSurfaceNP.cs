using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A cylinder whose u parameter is not treated as periodic.
    /// </summary>
    [Serializable]
    public class CylindricalSurfaceNP : CylindricalSurface
    {
        public CylindricalSurfaceNP(GeoPoint location, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis)
            : base(location, xAxis, yAxis, zAxis)
        {
        }
        public override bool IsUPeriodic => false;
        public override double UPeriod => 0.0;
    }
}
