namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Values of SheetMetalRollData.LoftKind that the smooth (developable) loft handles.
    /// </summary>
    public static class SheetMetalLoftKinds
    {
        public const int ConvexSmooth = 1;
        public const int ConvexSmoothRoundedSeam = 4;
    }
}
