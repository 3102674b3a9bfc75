/*
 * Holds one filled quadrilateral of a JWW drawing as four corners, each an X and Y value, plus a
 * colour number, and names its MFC class CDataSolid.
 */
using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// ソリッド要素 (a filled quadrilateral; Color only with pen colour 10).
    /// </summary>
    [Serializable]
    public sealed class JwwSolid : JwwEntity
    {
        internal override string MfcClassName => "CDataSolid";
        public double Point1X { get; set; }
        public double Point1Y { get; set; }
        public double Point2X { get; set; }
        public double Point2Y { get; set; }
        public double Point3X { get; set; }
        public double Point3Y { get; set; }
        public double Point4X { get; set; }
        public double Point4Y { get; set; }
        /// <summary>
        /// Starts at 0, since no default is set.
        /// </summary>
        public uint Color { get; set; }
    }
}
