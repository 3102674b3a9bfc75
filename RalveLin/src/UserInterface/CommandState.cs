namespace RalveLin.UserInterface
{
    /// <summary>
    /// State of a menu command, filled by <see cref="ICommandHandler.OnUpdateCommand"/>.
    /// </summary>
    public class CommandState
    {
        public CommandState()
        {
            Enabled = true;
        }

        public bool Enabled { get; set; }
        public bool Checked { get; set; }
        public bool Radio { get; set; }
    }
}
