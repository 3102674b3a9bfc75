namespace RalveLin.UserInterface
{
    /// <summary>
    /// A page of the properties explorer that shows entries (implemented by the forms library).
    /// </summary>
    public interface IPropertyPage
    {
        IFrame Frame { get; }
        void Add(IPropertyEntry entry, bool showOpen);
        void Remove(IPropertyEntry entry);
        void Clear();
        void Refresh(IPropertyEntry entry);
        void OpenSubEntries(IPropertyEntry entry, bool open);
        void StartEditLabel(IPropertyEntry entry);
        void MakeVisible(IPropertyEntry entry);
        void SelectEntry(IPropertyEntry entry);
        IPropertyEntry GetCurrentSelection();
    }
}
