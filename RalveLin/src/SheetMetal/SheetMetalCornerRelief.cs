namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Values of SheetMetalRules.ReliefType (in the order of the choices of the command): the kind of
    /// relief cut at the ends of a bend.
    /// </summary>
    public static class SheetMetalCornerRelief
    {
        public const int Rectangular = 0;
        public const int Round = 1;
        public const int None = 2;
    }
}
