namespace RalveLin
{
    /// <summary>
    /// Values of HoleDefinition.Entry (the shape at the top of a hole): 1 a counterbore (cylinder of
    /// EntryDiameter down to EntryDepth, cut by the straight branch of HoleGeometry.MakeTool), 2 a
    /// countersink (cone of EntryAngle). FixedToFace and MoveWithMaterial name the same values as
    /// HoleThickness reads them: a countersink stays at its face, a counterbore floor stays in the material.
    /// </summary>
    public static class HoleEntry
    {
        public const int None = 0;
        public const int CounterBore = 2;
        public const int Chamfer = 1;
        public const int FixedToFace = 2;
        public const int MoveWithMaterial = 1;
    }
}
