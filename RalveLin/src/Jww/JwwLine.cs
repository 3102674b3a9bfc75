using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// 線分要素 (a line from start to end).
    /// </summary>
    [Serializable]
    public sealed class JwwLine : JwwEntity
    {
        internal override string MfcClassName => "CDataSen";
        public double StartX { get; set; }
        public double StartY { get; set; }
        public double EndX { get; set; }
        public double EndY { get; set; }
    }
}
