using System;

namespace RalveLin
{
    /// <summary>
    /// A right-handed Cartesian coordinate system: a location and three perpendicular unit directions.
    /// </summary>
    [Serializable]
    public struct CoordSys
    {
        private GeoPoint location;
        private GeoVector directionX;
        private GeoVector directionY;
        private GeoVector directionZ;

        /// <summary>
        /// DirectionZ = dirX ^ dirY; dirY is made perpendicular to dirX.
        /// </summary>
        public CoordSys(GeoPoint location, GeoVector dirX, GeoVector dirY)
        {
            GeoVector z = dirX ^ dirY;
            if (z.Length == 0.0) throw new CoordSysException(CoordSysException.tExceptionType.ConstructorFailed);
            this.location = location;
            directionX = dirX.Normalized;
            directionZ = z.Normalized;
            directionY = directionZ ^ directionX;
        }
        public GeoPoint Location => location;
        public GeoVector DirectionX => directionX;
        public GeoVector DirectionY => directionY;
        public GeoVector DirectionZ => directionZ;
        public ModOp LocalToGlobal => new ModOp(directionX, directionY, directionZ, location);
        public ModOp GlobalToLocal => LocalToGlobal.GetInverse();
    }
}
