namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Values of SheetMetalRollData.LoftKind. The rounded-rectangle kinds are compared by order
    /// (>=), so they stay last.
    /// </summary>
    public static class SheetMetalLoftKind
    {
        public const int AxisSymmetric = 0;
        public const int CircleToCircle = 1;
        public const int Truncated = 1;
        public const int RoundedPolygon = 4;
        public const int RoundedRectangleToCircle = 2;
        public const int RoundedRectangleToRoundedRectangle = 3;
    }
}
