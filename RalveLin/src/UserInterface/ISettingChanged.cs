namespace RalveLin.UserInterface
{
    /// <summary>
    /// A setting that tells when its value changes.
    /// </summary>
    public interface ISettingChanged
    {
        event SettingChangedDelegate SettingChangedEvent;
    }
}
