/*
 * Declares what the properties explorer needs of an entry: texts to show, display flags, sub
 * entries and a context menu, plus callbacks for being added to or removed from a page, opened,
 * selected and edited.
 */
namespace RalveLin.UserInterface
{
    /// <summary>
    /// An entry of the properties explorer: a label, a value and maybe sub entries.
    /// </summary>
    public interface IPropertyEntry
    {
        string Label { get; }
        string LabelText { get; set; }
        string Value { get; }
        string ResourceId { get; }
        PropertyEntryType Flags { get; }
        bool ReadOnly { get; set; }
        IPropertyEntry[] SubItems { get; }
        MenuWithHandler[] ContextMenu { get; }
        IPropertyPage PropertyPage { get; }
        IPropertyEntry Parent { get; set; }
        void Added(IPropertyPage propertyPage);
        void Removed(IPropertyPage propertyPage);
        void Opened(bool isOpen);
        void Selected(IPropertyEntry previousSelected);
        void UnSelected(IPropertyEntry nowSelected);
        void StartEdit(bool editValue);
        /// <summary>
        /// newValue is the edited text; the entry types shown here parse it and change nothing when
        /// the edit is aborted or unmodified.
        /// </summary>
        void EndEdit(bool aborted, bool modified, string newValue);
        void SetFocus();
        void Refresh();
    }
}
