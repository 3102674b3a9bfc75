using System;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// How an entry is shown in the properties explorer.
    /// </summary>
    [Flags]
    public enum PropertyEntryType
    {
        None = 0,
        GroupTitle = 0x1,
        HasSubEntries = 0x2,
        Selectable = 0x4,
        LabelEditable = 0x8,
        ValueEditable = 0x10,
        ContextMenu = 0x20,
        ValueAsButton = 0x40,
        DropDown = 0x80,
        Checkable = 0x100,
        Highlight = 0x200,
        Bold = 0x400,
        ReadOnly = 0x800
    }
}
