using System.Collections.Generic;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Menu definitions by id: a menu id names the ids of its items; the item texts come from the
    /// string table.
    /// </summary>
    public static class MenuResource
    {
        private static readonly Dictionary<string, string[]> definitions = new Dictionary<string, string[]>
        {
            { "MenuId.PartsListVariableList", new[] { "MenuId.PartsListVariableList.New" } },
            { "MenuId.PartsListVariableEntry", new[] { "MenuId.PartsListVariableEntry.Edit", "MenuId.PartsListVariableEntry.Delete" } },
            { "MenuId.Setting.AutoSave.Folder", new[] { "MenuId.Setting.AutoSave.Folder.Browse" } },
        };

        /// <summary>
        /// The index of a command's image in the shared button image list, -1 when it has none
        /// (no command has an image entry: the button image strip is not shipped).
        /// </summary>
        public static int FindImageIndex(string menuId)
        {
            return imageIndices.TryGetValue(menuId, out int index) ? index : -1;
        }
        private static readonly Dictionary<string, int> imageIndices = new Dictionary<string, int>();

        /// <summary>
        /// Adds or replaces the definition of a menu: its item ids ("-" for a separator).
        /// </summary>
        public static void SetMenuDefinition(string menuId, string[] itemIds)
        {
            definitions[menuId] = itemIds;
        }

        /// <summary>
        /// The items of the menu <paramref name="menuId"/>, each routed to <paramref name="handler"/>.
        /// An unknown id gives an empty menu.
        /// </summary>
        public static MenuWithHandler[] LoadMenuDefinition(string menuId, bool mainMenu, ICommandHandler handler)
        {
            if (!definitions.TryGetValue(menuId, out string[] itemIds)) return new MenuWithHandler[0];
            List<MenuWithHandler> result = new List<MenuWithHandler>();
            foreach (string id in itemIds)
            {
                MenuWithHandler item = new MenuWithHandler(id, id == "-" ? "-" : StringTable.GetString(id), handler);
                if (definitions.ContainsKey(id) && id != menuId) item.SubMenus = LoadMenuDefinition(id, false, handler);
                result.Add(item);
            }
            return result.ToArray();
        }
    }
}
