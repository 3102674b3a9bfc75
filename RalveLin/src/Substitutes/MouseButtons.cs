using System;

namespace RalveLin.Substitutes
{
    /// <summary>
    /// Mouse buttons, independent of Windows Forms (same values as System.Windows.Forms.MouseButtons).
    /// </summary>
    [Flags]
    public enum MouseButtons
    {
        None = 0,
        Left = 0x100000,
        Right = 0x200000,
        Middle = 0x400000,
        XButton1 = 0x800000,
        XButton2 = 0x1000000
    }
}
