using System;
using System.Drawing;
using Point = System.Drawing.Point;
using RalveLin.UserInterface;

namespace RalveLin.Tests;

/// <summary>A canvas without a screen: only a size; the views connect to it, and Invalidated tells when one asks to be
/// painted again.</summary>
sealed class ScreenlessCanvas : ICanvas
{
    public ScreenlessCanvas(IFrame frame) { Frame = frame; }
    public Rectangle ClientRectangle => new Rectangle(0, 0, 400, 300);
    public IFrame Frame { get; }
    public string Cursor { get; set; }
    public IPaintTo3D PaintTo3D => null;
    public void ShowView(IView toShow) => toShow.Connect(this);
    public IView GetView() => null;
    public Point PointToClient(Point mousePosition) => mousePosition;
    /// <summary>Called when the view asks to be painted again.</summary>
    public Action Invalidated;
    public void Invalidate() => Invalidated?.Invoke();
    public void SetRubberBand(Rectangle rectangle, bool crossing) { }
    public void ClearRubberBand() { }
    public void ShowContextMenu(MenuWithHandler[] contextMenu, Point viewPosition, Action<int> collapsed = null) { }
}
