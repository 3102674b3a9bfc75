namespace RalveLin.UserInterface
{
    /// <summary>
    /// Receives menu commands by their id ("MenuId.xxx").
    /// </summary>
    public interface ICommandHandler
    {
        /// <summary>Executes the command; false if this handler does not know it.</summary>
        bool OnCommand(string MenuId);
        /// <summary>Sets the state of the command; false if this handler does not know it.</summary>
        bool OnUpdateCommand(string MenuId, CommandState CommandState);
        void OnSelected(MenuWithHandler selectedMenuItem, bool selected);
    }
}
