using RalveLin.Actions;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Every object can be shown as the feedback of an action (a rubber band line, a preview): it paints
    /// itself, its extent is its bounding cube, and a change of the object is a change of the feedback.
    /// </summary>
    public abstract partial class IGeoObjectImpl : IFeedBack
    {
        private FeedBackChangedDelegate feedBackChanged;

        BoundingCube IFeedBack.GetExtent() => GetExtent(0.0);

        event FeedBackChangedDelegate IFeedBack.FeedBackChangedEvent
        {
            add
            {
                if (feedBackChanged == null) DidChangeEvent += OnChangedAsFeedBack;
                feedBackChanged += value;
            }
            remove
            {
                feedBackChanged -= value;
                if (feedBackChanged == null) DidChangeEvent -= OnChangedAsFeedBack;
            }
        }

        private void OnChangedAsFeedBack(IGeoObject sender, GeoObjectChange change)
        {
            feedBackChanged?.Invoke(this);
        }
    }
}
