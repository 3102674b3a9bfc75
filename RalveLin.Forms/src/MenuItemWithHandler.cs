using System;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// A menu item for a <see cref="MenuWithHandler"/> entry: a click sends its id to the entry's
	/// handler, and before it is shown the handler decides whether it is enabled or checked.
	/// </summary>
	public class MenuItemWithHandler : ToolStripMenuItem
	{
		private static ToolTip toolTip;
		private static Control toolTipOwner;

		public MenuItemWithHandler(MenuWithHandler definition)
		{
			Definition = definition;
			Text = definition.Text;
			ShortcutKeyDisplayString = definition.ShowShortcut ? definition.Shortcut : null;
			if (definition.SubMenus != null)
			{
				DropDownItems.AddRange(MenuManager.MakeToolStripItems(definition.SubMenus));
				DropDownOpening += (s, e) => UpdateItems(DropDownItems);
			}
		}

		public MenuWithHandler Definition { get; }

		/// <summary>Enables and checks the items as their handlers say.</summary>
		internal static void UpdateItems(ToolStripItemCollection items)
		{
			foreach (ToolStripItem item in items)
			{
				if (!(item is MenuItemWithHandler menuItem) || menuItem.Definition.Target == null) continue;
				CommandState state = new CommandState();
				if (menuItem.Definition.Target.OnUpdateCommand(menuItem.Definition.ID, state))
				{
					menuItem.Enabled = state.Enabled;
					menuItem.Checked = state.Checked;
				}
			}
		}

		protected override void OnClick(EventArgs e)
		{
			base.OnClick(e);
			HideToolTip();
			if (Definition.SubMenus == null || Definition.SubMenus.Length == 0) Definition.Target?.OnCommand(Definition.ID);
		}

		protected override void OnMouseHover(EventArgs e)
		{
			base.OnMouseHover(e);
			Control owner = Owner;
			if (string.IsNullOrEmpty(Definition.ToolTip) || owner == null) return;
			toolTip ??= new ToolTip();
			toolTipOwner = owner;
			toolTip.Show(Definition.ToolTip, owner, Bounds.Right, Bounds.Top, 3000);
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			HideToolTip();
		}

		/// <summary>Hides the tooltip of a menu item if one is shown.</summary>
		public static void HideToolTip()
		{
			if (toolTip != null && toolTipOwner != null && !toolTipOwner.IsDisposed) toolTip.Hide(toolTipOwner);
			toolTipOwner = null;
		}
	}
}
