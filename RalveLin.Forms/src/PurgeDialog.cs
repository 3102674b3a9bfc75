/*
 * Shows what PurgeOperations.GetUnusedItems finds for the project, each row checked at the start,
 * and removes the checked rows when the purge button is pressed. ShowPurgeDialog builds the dialog
 * and shows it modally. It returns true when the dialog closes with OK, and only the purge button
 * sets that result. Purge reads the checked rows, takes the PurgeItem each one wraps, and hands
 * them to PurgeOperations.RemoveUnused inside the project's undo frame.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// Lists what PurgeOperations finds unused in a project (block definitions, layers, colours,
	/// line patterns and widths, hatch and dimension styles) and removes the checked ones.
	/// </summary>
	public class PurgeDialog : Form
	{
		private readonly Project project;
		private readonly CheckedListBox list = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true, IntegralHeight = false };

		private PurgeDialog(Project project)
		{
			this.project = project;
			Text = DialogText.Get("名前削除");
			FormBorderStyle = FormBorderStyle.SizableToolWindow;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size(360, 320);
			// Every row is added checked, so pressing purge without changing anything removes
			// everything that was found.
			foreach (PurgeItem item in PurgeOperations.GetUnusedItems(project)) list.Items.Add(new PurgeListItem(item), true);
			// When nothing was found, the button stays disabled and the label below says that
			// nothing can be removed.
			Button purge = new Button { Text = DialogText.Get("削除"), Width = 80, Enabled = list.Items.Count > 0 };
			Button close = new Button { Text = DialogText.Get("閉じる"), DialogResult = DialogResult.Cancel, Width = 80 };
			// Setting DialogResult after Purge closes the modal dialog with OK.
			purge.Click += (s, e) => { Purge(); DialogResult = DialogResult.OK; };
			FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
			buttons.Controls.Add(close);
			buttons.Controls.Add(purge);
			CancelButton = close;
			Label info = new Label { Dock = DockStyle.Top, Height = 22, Text = list.Items.Count > 0 ? DialogText.Get("使われていない定義") : DialogText.Get("削除できる項目はありません。") };
			// The filled list is added before the docked label and button panel, so it takes only
			// the space those two leave.
			Controls.Add(list);
			Controls.Add(info);
			Controls.Add(buttons);
		}

		private sealed class PurgeListItem
		{
			public PurgeListItem(PurgeItem item) { Item = item; }
			public PurgeItem Item { get; }
			/// <summary>
			/// Text of a row, for example the item's Kind, then ": ", then its Name.
			/// </summary>
			public override string ToString() => Item.Kind + ": " + Item.Name;
		}

		/// <summary>Shows the dialog for <paramref name="project"/>; true if something was removed.</summary>
		public static bool ShowPurgeDialog(Project project, IWin32Window owner)
		{
			if (project == null) return false;
			using (PurgeDialog dialog = new PurgeDialog(project)) return dialog.ShowDialog(owner) == DialogResult.OK;
		}

		private void Purge()
		{
			// The cast holds because the constructor adds only PurgeListItem rows.
			List<PurgeItem> remove = list.CheckedItems.Cast<PurgeListItem>().Select(i => i.Item).ToList();
			if (remove.Count == 0) return;
			// The removal runs inside the using block on the project's UndoFrame.
			using (project.Undo.UndoFrame) PurgeOperations.RemoveUnused(project, remove);
		}
	}
}
