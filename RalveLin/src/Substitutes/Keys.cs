using System;

namespace RalveLin.Substitutes
{
    /// <summary>
    /// Key codes and modifiers, independent of Windows Forms (same values as System.Windows.Forms.Keys).
    /// </summary>
    [Flags]
    public enum Keys
    {
        None = 0,
        Back = 8,
        Tab = 9,
        Enter = 13,
        Escape = 27,
        Space = 32,
        Delete = 46,
        KeyCode = 0xFFFF,
        Shift = 0x10000,
        Control = 0x20000,
        Alt = 0x40000,
        Modifiers = unchecked((int)0xFFFF0000)
    }
}
