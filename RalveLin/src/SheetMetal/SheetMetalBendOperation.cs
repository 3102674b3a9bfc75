namespace RalveLin.SheetMetal
{
    /// <summary>
    /// What the bend manager does with a bend.
    /// </summary>
    public enum SheetMetalBendOperation
    {
        Suppress,
        Resume,
        ChangeParent
    }
}
