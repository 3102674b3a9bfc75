using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// 文字要素 (text from start to end point, size, spacing, angle in degrees, font).
    /// </summary>
    [Serializable]
    public sealed class JwwText : JwwEntity
    {
        internal override string MfcClassName => "CDataMoji";
        public double StartX { get; set; }
        public double StartY { get; set; }
        public double EndX { get; set; }
        public double EndY { get; set; }
        public uint TextType { get; set; }
        public double SizeX { get; set; }
        public double SizeY { get; set; }
        public double Spacing { get; set; }
        public double AngleDegrees { get; set; }
        public string FontName { get; set; } = string.Empty;
        public string Text { get; set; } = string.Empty;
    }
}
