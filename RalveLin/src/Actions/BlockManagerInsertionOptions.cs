namespace RalveLin.Actions
{
    /// <summary>
    /// Options used by the Block Manager to insert a block.
    /// </summary>
    public sealed class BlockManagerInsertionOptions
    {
        public string FileName { get; set; } = string.Empty;

        public double ScaleX { get; set; } = 1.0;

        public double ScaleY { get; set; } = 1.0;

        /// <summary>
        /// When true, the angle is taken on screen and FixedAngleDegrees is not meant to be used.
        /// </summary>
        public bool AngleOnScreen { get; set; } = true;

        public double FixedAngleDegrees { get; set; }

        public bool Explode { get; set; }
    }
}
