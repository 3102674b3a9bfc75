using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// An attribute list whose current entry for new objects may also be "by layer" or "by block" (the colours, line
    /// widths and line patterns).
    /// </summary>
    [Serializable]
    public abstract class ByLayerAttributeList<T> : AttributeList<T> where T : class, INamedAttribute
    {
        private bool currentByLayer;
        private bool currentByBlock;

        public bool CurrentByLayer
        {
            get => currentByLayer;
            set => SetCurrentBy(value, !value && currentByBlock);
        }

        public bool CurrentByBlock
        {
            get => currentByBlock;
            set => SetCurrentBy(!value && currentByLayer, value);
        }

        // a pick of ByLayer or ByBlock is an undo step; an entry made current takes the place of both
        protected void SetCurrentBy(bool byLayer, bool byBlock)
        {
            Undo?.AddUndoStep(new ReversibleChange(this, nameof(SetCurrentBy), currentByLayer, currentByBlock));
            currentByLayer = byLayer;
            currentByBlock = byBlock;
            OnDidModify();
        }

        protected override void OnCurrentChanging()
        {
            if (currentByLayer || currentByBlock) SetCurrentBy(false, false);
        }
    }
}
