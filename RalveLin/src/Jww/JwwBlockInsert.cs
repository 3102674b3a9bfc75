using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// ブロック挿入要素 (an insert of a block definition by number).
    /// </summary>
    [Serializable]
    public sealed class JwwBlockInsert : JwwEntity
    {
        internal override string MfcClassName => "CDataBlock";
        public double X { get; set; }
        public double Y { get; set; }
        public double ScaleX { get; set; } = 1.0;
        public double ScaleY { get; set; } = 1.0;
        public double Rotation { get; set; }
        public uint BlockNumber { get; set; }
    }
}
