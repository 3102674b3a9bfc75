using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// An item of a print: painted with GDI onto the printer's graphics.
    /// </summary>
    public interface IPrintItemImpl
    {
        void Print(Graphics gr, bool doShading);
        IPrintItemImpl Clone();
    }
}
