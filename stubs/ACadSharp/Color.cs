// Stands in for ACadSharp.Color (ACadSharp is not served here): an AutoCAD colour index (1..255, 0 by block,
// 256 by layer) with an optional true colour (group 420).
namespace ACadSharp
{
    /// <summary>
    /// The colour of an entity or layer.
    /// </summary>
    public struct Color
    {
        public Color(short index)
        {
            Index = index;
            TrueColor = -1;
        }
        public Color(byte r, byte g, byte b)
        {
            Index = -1;
            TrueColor = (r << 16) | (g << 8) | b;
        }
        /// <summary>The colour index; -1 when only the true colour is given.</summary>
        public short Index { get; set; }
        /// <summary>The true colour as 0xRRGGBB, -1 if none.</summary>
        public int TrueColor { get; set; }
        public static Color ByLayer
        {
            get { return new Color(256); }
        }
        public static Color ByBlock
        {
            get { return new Color(0); }
        }
        public bool IsByLayer
        {
            get { return Index == 256 && TrueColor < 0; }
        }
        public bool IsByBlock
        {
            get { return Index == 0 && TrueColor < 0; }
        }
    }
}
