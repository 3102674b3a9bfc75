namespace RalveLin
{
    /// <summary>
    /// Values of HoleDefinition.Entry (the shape at the top of a hole) and of the placement
    /// flags.
    /// </summary>
    public static class HoleEntry
    {
        public const int None = 0;
        public const int CounterBore = 1;
        public const int Chamfer = 2;
        public const int FixedToFace = 3;
        public const int MoveWithMaterial = 4;
    }
}
