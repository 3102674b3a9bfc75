namespace RalveLin.UserInterface
{
    /// <summary>
    /// A setting named <paramref name="name"/> got the value <paramref name="newValue"/>.
    /// </summary>
    public delegate void SettingChangedDelegate(string name, object newValue);
}
