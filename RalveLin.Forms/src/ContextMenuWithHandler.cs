using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// A context menu built from <see cref="MenuWithHandler"/> entries; the handlers enable the items
	/// before it opens and get the chosen id.
	/// </summary>
	public class ContextMenuWithHandler : ContextMenuStrip
	{
		public ContextMenuWithHandler(MenuWithHandler[] definition)
		{
			Items.AddRange(MenuManager.MakeToolStripItems(definition));
			Opening += (s, e) => MenuItemWithHandler.UpdateItems(Items);
			ItemClicked += (s, e) => ChosenIndex = Items.IndexOf(e.ClickedItem);
			Closed += (s, e) => MenuItemWithHandler.HideToolTip();
		}

		/// <summary>The index of the item chosen at the top level (-1 while none is).</summary>
		public int ChosenIndex { get; private set; } = -1;
	}
}
