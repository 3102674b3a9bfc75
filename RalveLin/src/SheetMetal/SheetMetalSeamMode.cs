namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Values of SheetMetalRollData.SeamMode: 1 places the seam at SeamAngle (SeamRadians is
    /// only non-zero then) and closes the loft there.
    /// </summary>
    public static class SheetMetalSeamMode
    {
        public const int Default = 0;
        public const int Radians = 1;
        public const int Closed = 1;
    }
}
