namespace RalveLin.UserInterface
{
    /// <summary>
    /// What an object or setting shows in the properties explorer.
    /// </summary>
    public interface IShowProperty : IPropertyEntry
    {
    }
}
