namespace RalveLin.Substitutes
{
    /// <summary>
    /// Result of a dialog shown through IUIService, independent of Windows Forms.
    /// </summary>
    public enum DialogResult
    {
        None = 0,
        OK = 1,
        Cancel = 2,
        Abort = 3,
        Retry = 4,
        Ignore = 5,
        Yes = 6,
        No = 7
    }
}
