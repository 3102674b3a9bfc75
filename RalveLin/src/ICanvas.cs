using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// The control that shows a view (implemented by the forms library).
    /// </summary>
    public interface ICanvas
    {
        Rectangle ClientRectangle { get; }
        IFrame Frame { get; }
        string Cursor { get; set; }
        IPaintTo3D PaintTo3D { get; }
        void ShowView(IView toShow);
        IView GetView();
        System.Drawing.Point PointToClient(System.Drawing.Point mousePosition);
        void Invalidate();
        /// <summary>Shows a selection rectangle (dashed when <paramref name="crossing"/>: it selects what it touches).</summary>
        void SetRubberBand(Rectangle rectangle, bool crossing);
        void ClearRubberBand();
        void ShowContextMenu(UserInterface.MenuWithHandler[] contextMenu, System.Drawing.Point viewPosition, System.Action<int> collapsed = null);
    }
}
