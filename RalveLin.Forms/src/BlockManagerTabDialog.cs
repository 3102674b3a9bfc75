/*
 * Dialog that asks for a tab name and an existing folder. TabName and RootPath return the trimmed
 * text of their boxes. OK checks, in order, for a non-blank name, a name other than "HOME" in any
 * case, and an existing directory. On the first failure it shows a message and focuses the box at
 * fault; only when all three pass does it set DialogResult.OK and close. Browse starts the folder
 * picker at the current path if that path exists.
 */
using System;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	public partial class BlockManagerTabDialog : Form
	{
		public string TabName => tabNameTextBox.Text.Trim();
		public string RootPath => rootPathTextBox.Text.Trim();

		public BlockManagerTabDialog()
		{
			InitializeComponent();
		}

		private void browseButton_Click(object sender, EventArgs e)
		{
			using var dialog = new FolderBrowserDialog
			{
				Description = DialogText.Get("ブロックライブラリのトップフォルダを選択してください。"),
				ShowNewFolderButton = true,
				SelectedPath = System.IO.Directory.Exists(RootPath) ? RootPath : string.Empty
			};

			if (dialog.ShowDialog(this) == DialogResult.OK)
			{
				rootPathTextBox.Text = dialog.SelectedPath;
			}
		}

		private void okButton_Click(object sender, EventArgs e)
		{
			if (string.IsNullOrWhiteSpace(TabName))
			{
				MessageBox.Show(this, DialogText.Get("TAB名を入力してください。"), DialogText.Get("ブロックマネージャー"),
					MessageBoxButtons.OK, MessageBoxIcon.Information);
				tabNameTextBox.Focus();
				return;
			}

			// This is the same reserved-name rule that BlockManagerSettingsStore.Normalize applies
			// when it drops tabs.
			if (string.Equals(TabName, "HOME", StringComparison.OrdinalIgnoreCase))
			{
				MessageBox.Show(this, DialogText.Get("HOMEは固定TAB名のため使用できません。"), DialogText.Get("ブロックマネージャー"),
					MessageBoxButtons.OK, MessageBoxIcon.Information);
				tabNameTextBox.Focus();
				return;
			}

			if (!System.IO.Directory.Exists(RootPath))
			{
				MessageBox.Show(this, DialogText.Get("存在するブロックトップフォルダを指定してください。"), DialogText.Get("ブロックマネージャー"),
					MessageBoxButtons.OK, MessageBoxIcon.Information);
				rootPathTextBox.Focus();
				return;
			}

			DialogResult = DialogResult.OK;
			Close();
		}
	}
}
