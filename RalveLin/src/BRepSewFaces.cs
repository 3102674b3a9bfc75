namespace RalveLin
{
    /// <summary>
    /// BRepのサーフェス接合
    /// </summary>
    class BRepSewFaces
    {
    }
}
