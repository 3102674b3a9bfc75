/*
 * Describes a display change: why it happened (a zoom or a scroll direction) and which dragging
 * phase it belongs to.
 */
namespace RalveLin
{
    public class DisplayChangeArg
    {
        /// <summary>
        /// Only code in this assembly can create instances; the dragging phase starts as
        /// NotDragging and, being a public field, can be set afterwards.
        /// </summary>
        internal DisplayChangeArg(Reasons why)
        {
            Reason = why;
            DraggingMode = DraggingModes.NotDragging;
        }
        public Reasons Reason;
        public DraggingModes DraggingMode;
        public enum Reasons
        {
            Unknown,

            ZoomIn,
            ZoomOut,

            ScrollUp,
            ScrollDown,
            ScrollLeft,
            ScrollRight
        }
        public enum DraggingModes
        {
            NotDragging,
            StartDragging,
            Dragging,
            StopDragging
        }
    }
}
