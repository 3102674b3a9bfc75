/*
 * Carries the data of one menu item: its id, shown text, the command handler it goes to, optional
 * sub items, and image and shortcut details.
 */
namespace RalveLin.UserInterface
{
    /// <summary>
    /// A menu entry: its id, its text and the handler that executes it.
    /// </summary>
    public class MenuWithHandler
    {
        public MenuWithHandler()
        {
        }

        public MenuWithHandler(string id, string text, ICommandHandler target)
        {
            ID = id;
            Text = text;
            Target = target;
        }

        public string ID { get; set; }
        public string Text { get; set; }
        public ICommandHandler Target { get; set; }
        public MenuWithHandler[] SubMenus { get; set; }
        public string ImageName { get; set; }
        public int ImageIndex { get; set; } = -1;
        public string Shortcut { get; set; }
        public bool ShowShortcut { get; set; }
        public string ToolTip { get; set; }
        /// <summary>
        /// A separator is recognised by the id "-", or, when there is no id, by the text "-".
        /// </summary>
        public bool IsSeparator => ID == "-" || (ID == null && Text == "-");

        /// <summary>
        /// Each read builds a new separator object.
        /// </summary>
        public static MenuWithHandler Separator => new MenuWithHandler("-", "-", null);
    }
}
