using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// Lists the block definitions of a project that nothing places (no block reference in a model
	/// or in another used definition) and removes the checked ones.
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
			foreach (Block block in UnusedBlocks(project)) list.Items.Add(new BlockItem(block), true);
			Button purge = new Button { Text = DialogText.Get("削除"), Width = 80, Enabled = list.Items.Count > 0 };
			Button close = new Button { Text = DialogText.Get("閉じる"), DialogResult = DialogResult.Cancel, Width = 80 };
			purge.Click += (s, e) => { Purge(); DialogResult = DialogResult.OK; };
			FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
			buttons.Controls.Add(close);
			buttons.Controls.Add(purge);
			CancelButton = close;
			Label info = new Label { Dock = DockStyle.Top, Height = 22, Text = list.Items.Count > 0 ? DialogText.Get("使われていないブロック定義") : DialogText.Get("削除できる項目はありません。") };
			Controls.Add(list);
			Controls.Add(info);
			Controls.Add(buttons);
		}

		private sealed class BlockItem
		{
			public BlockItem(Block block) { Block = block; }
			public Block Block { get; }
			public override string ToString() => Block.Name;
		}

		/// <summary>Shows the dialog for <paramref name="project"/>; true if something was removed.</summary>
		public static bool ShowPurgeDialog(Project project, IWin32Window owner)
		{
			if (project == null) return false;
			using (PurgeDialog dialog = new PurgeDialog(project)) return dialog.ShowDialog(owner) == DialogResult.OK;
		}

		private void Purge()
		{
			List<Block> remove = list.CheckedItems.Cast<BlockItem>().Select(i => i.Block).ToList();
			if (remove.Count == 0) return;
			using (project.Undo.UndoFrame)
			{
				foreach (Block block in remove) project.RemoveBlockDefinition(block);
			}
		}

		/// <summary>The block definitions that no block reference in a model reaches, directly or through other definitions.</summary>
		internal static List<Block> UnusedBlocks(Project project)
		{
			HashSet<Block> used = new HashSet<Block>();
			foreach (Model model in project) foreach (IGeoObject go in model) CollectUsed(go, used);
			return project.SymbolList.OfType<Block>().Where(b => !used.Contains(b)).ToList();
		}

		private static void CollectUsed(IGeoObject go, HashSet<Block> used)
		{
			if (go is BlockRef reference && reference.ReferencedBlock != null && used.Add(reference.ReferencedBlock))
				CollectUsed(reference.ReferencedBlock, used);
			for (int i = 0; i < go.NumChildren; i++) CollectUsed(go.Child(i), used);
		}
	}
}
