namespace RalveLin.SheetMetal
{
    /// <summary>
    /// A relief cut at a bend root.  Its width is measured along the bend
    /// axis and its depth into the panel; it can be round or square.
    /// </summary>
    public sealed class SheetMetalRelief
    {
        public bool AtEnd { get; set; }
        public double Width { get; set; }
        public double Depth { get; set; }
        public bool Round { get; set; }
        /// <summary>
        /// Only reliefs with this flag set allow a miter on their bend.
        /// </summary>
        public bool ClearAdjacentSheet { get; set; }
    }
}
