namespace RalveLin.UserInterface
{
    public partial class StringProperty
    {
        private string contextMenuId;
        private ICommandHandler contextMenuHandler;

        /// <summary>
        /// Gives the entry the context menu <paramref name="menuId"/> (see <see cref="MenuResource"/>); its commands go to
        /// <paramref name="handler"/>.
        /// </summary>
        public void SetContextMenu(string menuId, ICommandHandler handler)
        {
            contextMenuId = menuId;
            contextMenuHandler = handler;
        }

        public override MenuWithHandler[] ContextMenu =>
            contextMenuId == null ? base.ContextMenu : MenuResource.LoadMenuDefinition(contextMenuId, false, contextMenuHandler);
    }
}
