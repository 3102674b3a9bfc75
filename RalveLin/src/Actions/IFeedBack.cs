namespace RalveLin.Actions
{
    public delegate void FeedBackChangedDelegate(IFeedBack sender);

    /// <summary>
    /// Something an action paints into the views while it runs (rubber band, preview, gizmo).
    /// </summary>
    public interface IFeedBack
    {
        void PaintTo3D(IPaintTo3D paintTo3D);
        BoundingCube GetExtent();
        event FeedBackChangedDelegate FeedBackChangedEvent;
    }
}
