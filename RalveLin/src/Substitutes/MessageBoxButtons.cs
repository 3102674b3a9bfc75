namespace RalveLin.Substitutes
{
    /// <summary>
    /// Buttons of a message box shown through IUIService, independent of Windows Forms.
    /// </summary>
    public enum MessageBoxButtons
    {
        OK = 0,
        OKCancel = 1,
        AbortRetryIgnore = 2,
        YesNoCancel = 3,
        YesNo = 4,
        RetryCancel = 5
    }
}
