namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Values of SheetMetalRollData.FormingMode: 0 rolls, 1 makes a developable curved loft.
    /// </summary>
    public static class SheetMetalFormingMode
    {
        public const int Roll = 0;
        public const int DevelopableCurvedLoft = 1;
    }
}
