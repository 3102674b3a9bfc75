namespace RalveLin
{
    /// <summary>
    /// How a drawing is printed (global setting "Printing.PrintingMode"): Simple prints a bitmap of the view,
    /// GDI draws the objects onto the printer's graphics.
    /// </summary>
    public enum PrintingMode
    {
        Simple = 0,
        GDI = 1
    }
}
