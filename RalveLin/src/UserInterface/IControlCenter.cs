namespace RalveLin.UserInterface
{
    /// <summary>
    /// The properties explorer: a set of tabbed property pages (implemented by the forms library).
    /// </summary>
    public interface IControlCenter
    {
        IPropertyPage AddPropertyPage(string titleId, int iconId);
        IPropertyPage GetPropertyPage(string titleId);
        IPropertyPage ActivePropertyPage { get; }
        bool ShowPropertyPage(string titleId);
        void HidePropertyPage(string titleId);
        void RemovePropertyPage(string titleId);
    }
}
