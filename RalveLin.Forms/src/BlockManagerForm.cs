/*
 * The block library window lists the drawing files found under library roots and raises an insert
 * request for the chosen one. The constructor loads the user tabs and the last window state from
 * BlockManagerSettingsStore. RefreshTabs then rebuilds the tab pages and calls ShowTab, which
 * builds the folder tree lazily and selects a folder. ShowFolder lists that folder's files and
 * awaits the preview loader. Page 0 is always the home tab, and user tab i sits at page i + 1;
 * ActiveRoot, RefreshTabs and RemoveTab all rely on that offset. Each new ShowFolder cancels the
 * preview load still running for the previous folder, and closing the window saves its state.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// The block library window: tabs of library folders (the fixed HOME tab and the user's tabs), the
	/// folder tree of the active tab, the drawings of the chosen folder with previews, and the insert
	/// options. A double click (or Insert) asks the owner to place the drawing as a block
	/// (<see cref="InsertRequested"/>). Tabs and the window state are kept in the global settings.
	/// </summary>
	public partial class BlockManagerForm : Form
	{
		private const string HomeTabName = "HOME";
		private static readonly string[] drawingPatterns = { "*.jdc", "*.jdc.json", "*.dxf", "*.dwg", "*.jww" };

		/// <summary>
		/// Gets the full paths in list order and returns images at the same positions; a null entry
		/// gets no preview, and a null loader means no previews are loaded at all.
		/// </summary>
		private readonly Func<string[], CancellationToken, Task<Image[]>> previewLoader;
		private readonly List<BlockManagerLibraryTab> userTabs;
		private readonly TabControl tabs = new TabControl { Dock = DockStyle.Top, Height = 24 };
		private readonly TreeView folders = new TreeView { Dock = DockStyle.Left, Width = 200, HideSelection = false };
		private readonly ListView files = new ListView { Dock = DockStyle.Fill, View = View.LargeIcon, MultiSelect = false };
		private readonly ImageList previews = new ImageList { ImageSize = new Size(96, 72), ColorDepth = ColorDepth.Depth32Bit };
		private readonly CheckBox explode = new CheckBox { Text = DialogText.Get("分解して挿入"), AutoSize = true };
		private readonly TextBox scaleX = new TextBox { Width = 60 };
		private readonly TextBox scaleY = new TextBox { Width = 60 };
		private readonly CheckBox angleOnScreen = new CheckBox { Text = DialogText.Get("角度を画面で指定"), AutoSize = true };
		private readonly TextBox fixedAngle = new TextBox { Width = 60 };
		/// <summary>
		/// Cancellation source of the preview load in flight; it is replaced on each ShowFolder and
		/// cancelled by the next folder or by closing the window.
		/// </summary>
		private CancellationTokenSource previewCancel;
		/// <summary>
		/// The folder selected in the last session; the first ShowTab uses it and then clears it,
		/// so later tab switches start at the root.
		/// </summary>
		private string initialFolder;

		public BlockManagerForm(Func<string[], CancellationToken, Task<Image[]>> previewLoader)
		{
			this.previewLoader = previewLoader;
			Text = DialogText.Get("ブロックマネージャー");
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.Manual;
			MinimumSize = new Size(480, 360);
			files.LargeImageList = previews;

			Button addTab = new Button { Text = "+", Width = 28 };
			Button removeTab = new Button { Text = "-", Width = 28 };
			Button insert = new Button { Text = DialogText.Get("挿入"), Width = 80 };
			addTab.Click += (s, e) => AddTab();
			removeTab.Click += (s, e) => RemoveTab();
			insert.Click += (s, e) => RequestInsert();
			FlowLayoutPanel options = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, WrapContents = false };
			options.Controls.AddRange(new Control[] {
				addTab, removeTab, explode,
				new Label { Text = "X", AutoSize = true, Padding = new Padding(0, 6, 0, 0) }, scaleX,
				new Label { Text = "Y", AutoSize = true, Padding = new Padding(0, 6, 0, 0) }, scaleY,
				angleOnScreen, fixedAngle, insert });
			Controls.Add(files);
			Controls.Add(new Splitter { Dock = DockStyle.Left });
			Controls.Add(folders);
			Controls.Add(tabs);
			Controls.Add(options);

			userTabs = BlockManagerSettingsStore.LoadUserTabs();
			BlockManagerUiState state = BlockManagerSettingsStore.LoadUiState();
			explode.Checked = state.Explode;
			scaleX.Text = state.ScaleX.ToString("0.####");
			scaleY.Text = state.ScaleY.ToString("0.####");
			angleOnScreen.Checked = state.AngleOnScreen;
			fixedAngle.Text = state.FixedAngleDegrees.ToString("0.####");
			fixedAngle.Enabled = !state.AngleOnScreen;
			angleOnScreen.CheckedChanged += (s, e) => fixedAngle.Enabled = !angleOnScreen.Checked;
			// A stored width or height of zero or less falls back to 720 by 520, while the stored
			// location is used as it is.
			Size = state.WindowWidth > 0 && state.WindowHeight > 0 ? new Size(state.WindowWidth, state.WindowHeight) : new Size(720, 520);
			Location = new Point(state.WindowOffsetX, state.WindowOffsetY);
			initialFolder = state.SelectedFolder;

			// the root node is expanded as the first tab is shown: its subfolders are filled on expanding
			folders.BeforeExpand += (s, e) => FillSubFolders(e.Node);
			// The SelectedIndexChanged handler is attached only after this call, so setting
			// SelectedIndex inside RefreshTabs does not run the first ShowTab a second time.
			RefreshTabs(state.ActiveTabName);
			tabs.SelectedIndexChanged += (s, e) => ShowTab();
			folders.AfterSelect += (s, e) => ShowFolder(e.Node?.Tag as string);
			files.ItemActivate += (s, e) => RequestInsert();
		}

		/// <summary>Raised when the user asks to insert the chosen drawing with the current options.</summary>
		public event EventHandler<BlockManagerInsertRequestEventArgs> InsertRequested;

		/// <summary>The installed program's block library (Program sets it), else the documents folder.</summary>
		private static string HomeRoot => AppDomain.CurrentDomain.GetData("CyneVia.BlockHome") as string ?? Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);

		private string ActiveRoot
		{
			get
			{
				// Page 0 is the home tab, and -1 (no page selected) also maps to the home root.
				if (tabs.SelectedIndex <= 0) return HomeRoot;
				return userTabs[tabs.SelectedIndex - 1].RootPath;
			}
		}

		private void RefreshTabs(string activeName)
		{
			tabs.TabPages.Clear();
			tabs.TabPages.Add(HomeTabName);
			foreach (BlockManagerLibraryTab tab in userTabs) tabs.TabPages.Add(tab.Name);
			// The name is matched case-insensitively; an unknown name gives -1 and so page 0. For
			// example, "Parts" at userTabs index 2 selects page 3.
			int index = userTabs.FindIndex(t => string.Equals(t.Name, activeName, StringComparison.OrdinalIgnoreCase));
			tabs.SelectedIndex = index + 1;
			ShowTab();
		}

		private void ShowTab()
		{
			folders.Nodes.Clear();
			string root = ActiveRoot;
			// A missing or deleted root leaves the tree empty and clears the file list.
			if (string.IsNullOrEmpty(root) || !Directory.Exists(root)) { ShowFolder(null); return; }
			TreeNode rootNode = MakeFolderNode(root, tabs.SelectedTab?.Text ?? root);
			folders.Nodes.Add(rootNode);
			rootNode.Expand();
			TreeNode select = rootNode;
			// The remembered folder is only searched for when it lies under this root by a
			// case-insensitive prefix test; otherwise the root stays selected.
			if (!string.IsNullOrEmpty(initialFolder) && initialFolder.StartsWith(root, StringComparison.OrdinalIgnoreCase))
				select = FindFolderNode(rootNode, initialFolder) ?? rootNode;
			initialFolder = null;
			folders.SelectedNode = select;
			ShowFolder(select.Tag as string);
		}

		private static TreeNode MakeFolderNode(string path, string text)
		{
			TreeNode node = new TreeNode(text) { Tag = path };
			// The placeholder is an empty node with no Tag, so the expand arrow shows;
			// FillSubFolders recognises it by that null Tag.
			if (SubFolders(path).Any()) node.Nodes.Add(new TreeNode()); // placeholder until expanded
			return node;
		}

		private static IEnumerable<string> SubFolders(string path)
		{
			// Folders are sorted case-insensitively, and a folder that cannot be read counts as
			// having no subfolders.
			try { return Directory.GetDirectories(path).OrderBy(d => d, StringComparer.OrdinalIgnoreCase).ToArray(); }
			catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { return Array.Empty<string>(); }
		}

		private static void FillSubFolders(TreeNode node)
		{
			// Only a node whose single child is the placeholder is filled, so a second expansion,
			// or repeated calls from FindFolderNode, adds nothing twice.
			if (node.Nodes.Count != 1 || node.Nodes[0].Tag != null) return;
			node.Nodes.Clear();
			foreach (string dir in SubFolders((string)node.Tag)) node.Nodes.Add(MakeFolderNode(dir, Path.GetFileName(dir)));
		}

		private static TreeNode FindFolderNode(TreeNode node, string path)
		{
			// The trailing separator is trimmed from the target, so "C:\Lib\A\" matches the node
			// tagged "C:\Lib\A". A prefix match can also enter a sibling such as "C:\Lib\AB"; that
			// branch returns null, and the loop tries the next child.
			if (string.Equals((string)node.Tag, path.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)) return node;
			FillSubFolders(node);
			foreach (TreeNode child in node.Nodes)
				if (child.Tag is string p && path.StartsWith(p, StringComparison.OrdinalIgnoreCase))
				{
					TreeNode found = FindFolderNode(child, path);
					if (found != null) return found;
				}
			return null;
		}

		/// <summary>Lists the drawings of <paramref name="folder"/> and loads their previews in the background.</summary>
		private async void ShowFolder(string folder)
		{
			// The previous load is cancelled first, so its images are never put into the new list.
			previewCancel?.Cancel();
			files.Items.Clear();
			previews.Images.Clear();
			if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder)) return;
			string[] names;
			// Matches of all patterns are merged, duplicates removed and the paths sorted, so list
			// item i, names[i] and the loader's images[i] all refer to one file.
			try { names = drawingPatterns.SelectMany(p => Directory.GetFiles(folder, p)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToArray(); }
			catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { return; }
			foreach (string name in names) files.Items.Add(new ListViewItem(Path.GetFileName(name)) { Tag = name });
			if (previewLoader == null || names.Length == 0) return;
			// The local copy matters after the await: previewCancel may by then belong to a newer
			// call, and this call's own source tells whether it was superseded.
			CancellationTokenSource cancel = previewCancel = new CancellationTokenSource();
			Image[] images;
			try { images = await previewLoader(names, cancel.Token); }
			catch (OperationCanceledException) { return; }
			// This also stops when the window was disposed during the load.
			if (cancel.IsCancellationRequested || IsDisposed || images == null) return;
			for (int i = 0; i < images.Length && i < files.Items.Count; i++)
			{
				if (images[i] == null) continue;
				// drawn into the list's size with its shape kept: the list would stretch a 16:9 picture to 4:3
				Size size = previews.ImageSize;
				// Example: a 1920x1080 image into 96x72 gives the factors 0.05 and 0.0667. The
				// smaller one, 0.05, wins, so the image is drawn at 96x54 with a 9-pixel offset at
				// the top.
				float scale = Math.Min((float)size.Width / images[i].Width, (float)size.Height / images[i].Height);
				Bitmap fitted = new Bitmap(size.Width, size.Height);
				using (Graphics g = Graphics.FromImage(fitted))
				{
					g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
					g.DrawImage(images[i], (size.Width - images[i].Width * scale) / 2, (size.Height - images[i].Height * scale) / 2, images[i].Width * scale, images[i].Height * scale);
				}
				previews.Images.Add(fitted);
				// The index is taken from the image count, because skipped null images make image
				// positions differ from item positions.
				files.Items[i].ImageIndex = previews.Images.Count - 1;
			}
		}

		private void AddTab()
		{
			using (BlockManagerTabDialog dialog = new BlockManagerTabDialog())
			{
				if (dialog.ShowDialog(this) != DialogResult.OK) return;
				// A tab of the same name, compared case-insensitively, is replaced, and the new
				// tab goes to the end.
				userTabs.RemoveAll(t => string.Equals(t.Name, dialog.TabName, StringComparison.OrdinalIgnoreCase));
				userTabs.Add(new BlockManagerLibraryTab { Name = dialog.TabName, RootPath = dialog.RootPath });
				BlockManagerSettingsStore.SaveUserTabs(userTabs);
				RefreshTabs(dialog.TabName);
			}
		}

		private void RemoveTab()
		{
			// The home tab cannot be removed; after a removal the home tab is shown.
			if (tabs.SelectedIndex <= 0) return;
			userTabs.RemoveAt(tabs.SelectedIndex - 1);
			BlockManagerSettingsStore.SaveUserTabs(userTabs);
			RefreshTabs(HomeTabName);
		}

		/// <summary>
		/// Parses with the current culture and falls back on unparsable text as well as on NaN or
		/// infinity.
		/// </summary>
		private static double ParseOr(TextBox box, double fallback) => double.TryParse(box.Text, out double v) && double.IsFinite(v) ? v : fallback;

		private void RequestInsert()
		{
			// Nothing is raised unless an item is selected and carries a path.
			if (files.SelectedItems.Count == 0 || !(files.SelectedItems[0].Tag is string fileName)) return;
			InsertRequested?.Invoke(this, new BlockManagerInsertRequestEventArgs(fileName, explode.Checked, ParseOr(scaleX, 1.0), ParseOr(scaleY, 1.0), angleOnScreen.Checked, ParseOr(fixedAngle, 0.0)));
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			previewCancel?.Cancel();
			// When the window is minimized or maximized, RestoreBounds is saved, so the next
			// opening gets the normal size.
			Rectangle bounds = WindowState == FormWindowState.Normal ? Bounds : RestoreBounds;
			BlockManagerSettingsStore.SaveUiState(new BlockManagerUiState
			{
				ActiveTabName = tabs.SelectedTab?.Text ?? HomeTabName,
				SelectedFolder = folders.SelectedNode?.Tag as string ?? string.Empty,
				Explode = explode.Checked,
				ScaleX = ParseOr(scaleX, 1.0),
				ScaleY = ParseOr(scaleY, 1.0),
				AngleOnScreen = angleOnScreen.Checked,
				FixedAngleDegrees = ParseOr(fixedAngle, 0.0),
				WindowOffsetX = bounds.X,
				WindowOffsetY = bounds.Y,
				WindowWidth = bounds.Width,
				WindowHeight = bounds.Height,
			});
			base.OnFormClosed(e);
		}
	}
}
