using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// A paint handler of a view for one drawing aspect (see PaintBuffer.DrawingAspect).
    /// </summary>
    public delegate void PaintView(Rectangle extent, IView view, IPaintTo3D paintTo3D);
}
