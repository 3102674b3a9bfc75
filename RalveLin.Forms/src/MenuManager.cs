/*
 * Builds WinForms menus from arrays of MenuWithHandler definitions. A context menu takes the array
 * as it is, while a menu strip turns each entry into a menu item, or into a separator when the
 * entry is null or its text is "-".
 */
using RalveLin.Forms;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	internal class MenuManager
	{
		internal static ContextMenuWithHandler MakeContextMenu(MenuWithHandler[] definition)
		{
			var contextMenuStrip1 = new ContextMenuWithHandler(definition);
			return contextMenuStrip1;
		}
		internal static MenuStrip MakeMenuStrip(MenuWithHandler[] definition)
		{
			// Create MenuStrip
			var menuStrip1 = new MenuStrip();
			if (definition != null)
			{
				var items = MakeToolStripItems(definition);
				menuStrip1.Items.AddRange(items);
			}
			// Each time the strip deactivates, MenuItemWithHandler.HideToolTip is called.
			menuStrip1.MenuDeactivate += (s, e) => MenuItemWithHandler.HideToolTip();
			return menuStrip1;
		}

		internal static ToolStripItem[] MakeToolStripItems(MenuWithHandler[] definition)
		{
			// A null array gives an empty item array, and the items keep the order of the
			// definitions.
			if (definition == null) return Array.Empty<ToolStripItem>();
			var items = new ToolStripItem[definition.Length];
			for (int i = 0; i < definition.Length; i++)
				items[i] = MakeToolStripItem(definition[i]);
			return items;
		}
		static ToolStripItem MakeToolStripItem(MenuWithHandler definition)
		{
			// The null check comes first so that Text is never read on a missing entry.
			if (definition is null) return new ToolStripSeparator();
			if (definition.Text == "-") return new ToolStripSeparator();
			return new MenuItemWithHandler(definition);
		}
	}
}
