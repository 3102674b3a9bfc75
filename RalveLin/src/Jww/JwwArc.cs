using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// 円・円弧要素 (circle, arc or elliptic arc: Flatness is the ratio of the axes, TiltAngle the rotation).
    /// </summary>
    [Serializable]
    public sealed class JwwArc : JwwEntity
    {
        internal override string MfcClassName => "CDataEnko";
        public double CenterX { get; set; }
        public double CenterY { get; set; }
        public double Radius { get; set; }
        public double StartAngle { get; set; }
        public double SweepAngle { get; set; }
        public double TiltAngle { get; set; }
        public double Flatness { get; set; } = 1.0;
        public uint FullCircle { get; set; }
    }
}
