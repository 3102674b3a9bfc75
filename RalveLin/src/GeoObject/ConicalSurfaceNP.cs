using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A cone whose u parameter is not treated as periodic.
    /// </summary>
    [Serializable]
    public class ConicalSurfaceNP : ConicalSurface
    {
        public ConicalSurfaceNP(GeoPoint apex, GeoVector xAxis, GeoVector yAxis, GeoVector zAxis, double openingAngle, double vOffset)
            : base(apex, xAxis, yAxis, zAxis, openingAngle, vOffset)
        {
        }
        public override bool IsUPeriodic => false;
        public override double UPeriod => 0.0;
    }
}
