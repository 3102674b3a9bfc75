namespace RalveLin
{
    /// <summary>
    /// Marks a painting target whose display lists live only for one frame (they are not kept
    /// between paints, so cached lists must be rebuilt).
    /// </summary>
    public interface ITransientFrameCache
    {
    }
}
