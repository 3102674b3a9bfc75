/*
 * Builds a ToolStrip from command ids. "-" adds a separator; any other id adds a button named by
 * the id and labelled from the string table. A button gets an image when its image index is in
 * range, and its click passes the id to frame.OnCommand. If the frame is also an ICommandHandler,
 * an Application.Idle handler asks it for each button's state, and disposing the strip unhooks
 * that handler.
 */
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// Tool strips made of command ids: each button sends its id to the frame, which enables it.
	/// </summary>
	public static class ToolBars
	{
		public static ToolStrip MakeToolStrip(string[] menuIds, string name, IFrame frame)
		{
			ToolStrip strip = new ToolStrip { Name = name };
			ICommandHandler handler = frame as ICommandHandler;
			foreach (string id in menuIds)
			{
				if (id == "-") { strip.Items.Add(new ToolStripSeparator()); continue; }
				string text = StringTable.GetString(id);
				ToolStripButton button = new ToolStripButton(text) { Name = id, ToolTipText = text };
				int index = MenuResource.FindImageIndex(id);
				// A negative or too large index leaves the button showing its text.
				if (index >= 0 && index < ButtonImages.ButtonImageList.Images.Count)
				{
					button.Image = ButtonImages.ButtonImageList.Images[index];
					button.DisplayStyle = ToolStripItemDisplayStyle.Image;
				}
				button.Click += (s, e) => frame.OnCommand(id);
				strip.Items.Add(button);
			}
			if (handler != null)
				Application.Idle += UpdateButtons;
			// Application.Idle is static, so without this the disposed strip would stay referenced
			// and keep being updated.
			strip.Disposed += (s, e) => Application.Idle -= UpdateButtons;
			return strip;

			void UpdateButtons(object sender, System.EventArgs e)
			{
				foreach (ToolStripItem item in strip.Items)
				{
					if (!(item is ToolStripButton button)) continue;
					CommandState state = new CommandState();
					// Enabled and Checked change only when the handler answers true; otherwise the
					// button keeps its last state.
					if (handler.OnUpdateCommand(button.Name, state))
					{
						button.Enabled = state.Enabled;
						button.Checked = state.Checked;
					}
				}
			}
		}
	}
}
