using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// A tab of the <see cref="PropertiesExplorer"/>: the entries as a tree ("label: value"), sub
	/// entries below their parent. The value of the selected entry is edited in the box below the tree
	/// (Enter accepts, Escape drops), or picked from the list below the tree for an entry with a list of choices; its
	/// label by a label edit in the tree.
	/// </summary>
	public class PropertyPage : TabPage, IPropertyPage
	{
		private readonly PropertiesExplorer explorer;
		private readonly TreeView tree = new TreeView();
		private readonly TextBox valueBox = new TextBox();
		private readonly ComboBox choiceBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Bottom, Visible = false };
		private readonly Dictionary<IPropertyEntry, TreeNode> nodes = new Dictionary<IPropertyEntry, TreeNode>();
		private IPropertyEntry selected;

		internal PropertyPage(string titleId, PropertiesExplorer explorer)
		{
			this.explorer = explorer;
			TitleId = titleId;
			Text = StringTable.GetString(titleId);
			tree.Dock = DockStyle.Fill;
			tree.HideSelection = false;
			tree.AfterSelect += (s, e) => Select(e.Node?.Tag as IPropertyEntry);
			tree.AfterExpand += (s, e) => (e.Node.Tag as IPropertyEntry)?.Opened(true);
			tree.AfterCollapse += (s, e) => (e.Node.Tag as IPropertyEntry)?.Opened(false);
			tree.AfterLabelEdit += OnAfterLabelEdit;
			tree.NodeMouseClick += OnNodeMouseClick;
			valueBox.Dock = DockStyle.Bottom;
			valueBox.KeyDown += OnValueKeyDown;
			choiceBox.SelectionChangeCommitted += (s, e) => Accept(choiceBox.SelectedItem as string);
			// Mono commits no choice changed with the keys: one changed in the shown, closed list (not the value put in
			// by Select or Refresh) is taken at once, and Return takes the shown one
			choiceBox.SelectedIndexChanged += (s, e) => { if (choiceBox.Visible && !choiceBox.DroppedDown && choiceBox.SelectedItem as string != selected?.Value) Accept(choiceBox.SelectedItem as string); };
			// a list dropped down by a click takes the keys (Mono leaves the focus where it was, nowhere once the box that had it was hidden)
			choiceBox.DropDown += (s, e) => choiceBox.Focus();
			choiceBox.KeyDown += (s, e) => { if (choiceBox.Visible && e.KeyCode == Keys.Enter) Accept(choiceBox.SelectedItem as string); };
			Controls.Add(tree);
			Controls.Add(valueBox);
			Controls.Add(choiceBox);
		}

		public string TitleId { get; }

		public IFrame Frame => explorer.Frame;

		public void Add(IPropertyEntry entry, bool showOpen)
		{
			if (entry == null || nodes.ContainsKey(entry)) return;
			TreeNode node = MakeNode(entry);
			tree.Nodes.Add(node);
			if (showOpen) node.Expand();
		}

		private TreeNode MakeNode(IPropertyEntry entry)
		{
			TreeNode node = new TreeNode(NodeText(entry)) { Tag = entry };
			if ((entry.Flags & PropertyEntryType.Highlight) != 0) node.ForeColor = System.Drawing.Color.Red;
			nodes[entry] = node;
			entry.Added(this);
			IPropertyEntry[] subItems = entry.SubItems;
			if (subItems != null)
				foreach (IPropertyEntry sub in subItems)
				{
					if (sub == null) continue;
					sub.Parent = entry;
					node.Nodes.Add(MakeNode(sub));
				}
			return node;
		}

		private static string NodeText(IPropertyEntry entry)
		{
			string value = entry.Value;
			return string.IsNullOrEmpty(value) ? entry.Label : entry.Label + ": " + value;
		}

		public void Remove(IPropertyEntry entry)
		{
			if (entry == null || !nodes.TryGetValue(entry, out TreeNode node)) return;
			Forget(node);
			node.Remove();
		}

		private void Forget(TreeNode node)
		{
			foreach (TreeNode child in node.Nodes) Forget(child);
			if (node.Tag is IPropertyEntry entry)
			{
				nodes.Remove(entry);
				if (ReferenceEquals(selected, entry)) selected = null;
				entry.Removed(this);
			}
		}

		public void Clear()
		{
			foreach (TreeNode node in tree.Nodes) Forget(node);
			tree.Nodes.Clear();
			selected = null;
			valueBox.Text = string.Empty;
			valueBox.ReadOnly = true;
			choiceBox.Visible = false;
			valueBox.Visible = true;
		}

		/// <summary>Shows the entry's current label, value and sub entries. Sub entries that are still the same are kept
		/// (and shown again), so that an entry refreshed while the mouse moves keeps its place and selection.</summary>
		public void Refresh(IPropertyEntry entry)
		{
			if (entry == null || !nodes.TryGetValue(entry, out TreeNode node)) return;
			string text = NodeText(entry);
			if (node.Text != text) node.Text = text;
			IPropertyEntry[] subItems = (entry.SubItems ?? new IPropertyEntry[0]).Where(sub => sub != null).ToArray();
			if (subItems.SequenceEqual(node.Nodes.Cast<TreeNode>().Select(child => child.Tag as IPropertyEntry)))
			{
				foreach (IPropertyEntry sub in subItems) Refresh(sub);
			}
			else
			{
				bool expanded = node.IsExpanded;
				foreach (TreeNode child in node.Nodes) Forget(child);
				node.Nodes.Clear();
				foreach (IPropertyEntry sub in subItems)
				{
					sub.Parent = entry;
					node.Nodes.Add(MakeNode(sub));
				}
				if (expanded) node.Expand();
			}
			if (ReferenceEquals(entry, selected) && !valueBox.Focused) valueBox.Text = entry.Value ?? string.Empty;
			if (ReferenceEquals(entry, selected) && choiceBox.Visible) choiceBox.SelectedItem = entry.Value;
		}

		/// <summary>Shows the current values of all entries of the page.</summary>
		internal void RefreshAll()
		{
			foreach (TreeNode node in tree.Nodes.Cast<TreeNode>().ToList()) Refresh(node.Tag as IPropertyEntry);
		}

		/// <summary>A right click on an entry with a context menu opens it; its commands go to the menu's handlers.</summary>
		private void OnNodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			if (e.Button != MouseButtons.Right || !(e.Node.Tag is IPropertyEntry entry)) return;
			tree.SelectedNode = e.Node;
			MenuWithHandler[] menu = entry.ContextMenu;
			if (menu != null && menu.Length > 0) new ContextMenuWithHandler(menu).Show(tree, e.Location);
		}

		public void OpenSubEntries(IPropertyEntry entry, bool open)
		{
			if (entry == null || !nodes.TryGetValue(entry, out TreeNode node)) return;
			if (open) node.Expand(); else node.Collapse();
		}

		public void StartEditLabel(IPropertyEntry entry)
		{
			if (entry == null || !nodes.TryGetValue(entry, out TreeNode node)) return;
			tree.LabelEdit = true;
			node.Text = entry.Label;
			entry.StartEdit(false);
			node.BeginEdit();
		}

		private void OnAfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			tree.LabelEdit = false;
			if (!(e.Node.Tag is IPropertyEntry entry)) return;
			e.CancelEdit = true;
			entry.EndEdit(e.Label == null, e.Label != null && e.Label != entry.Label, e.Label ?? entry.Label);
			e.Node.Text = NodeText(entry);
		}

		public void MakeVisible(IPropertyEntry entry)
		{
			if (entry != null && nodes.TryGetValue(entry, out TreeNode node)) node.EnsureVisible();
		}

		public void SelectEntry(IPropertyEntry entry)
		{
			if (entry != null && nodes.TryGetValue(entry, out TreeNode node)) tree.SelectedNode = node;
		}

		public IPropertyEntry GetCurrentSelection() => selected;

		private void Select(IPropertyEntry entry)
		{
			if (ReferenceEquals(entry, selected)) return;
			IPropertyEntry previous = selected;
			previous?.UnSelected(entry);
			selected = entry;
			valueBox.Text = entry?.Value ?? string.Empty;
			valueBox.ReadOnly = entry == null || entry.ReadOnly;
			// a drop-down entry offers its choices in the list instead of the text box
			string[] choices = entry == null || entry.ReadOnly || (entry.Flags & PropertyEntryType.DropDown) == 0 ? null
				: (entry as MultipleChoiceProperty)?.Choices ?? (entry as BooleanProperty)?.Choices;
			choiceBox.Items.Clear();
			if (choices != null) choiceBox.Items.AddRange(choices);
			choiceBox.SelectedItem = entry?.Value;
			choiceBox.Visible = choices != null;
			valueBox.Visible = choices == null;
			entry?.Selected(previous);
		}

		/// <summary>Takes <paramref name="text"/> as the new value of the selected entry (a choice picked from the list
		/// or a value confirmed with Enter counts as given, also when it is the value shown).</summary>
		private void Accept(string text)
		{
			if (selected == null || selected.ReadOnly || text == null) return;
			selected.StartEdit(true);
			selected.EndEdit(false, true, text);
			Refresh(selected);
			valueBox.Text = selected?.Value ?? string.Empty;
			// the value may have changed an object of the drawing
			foreach (IView view in Frame?.AllViews ?? new IView[0]) view.InvalidateAll();
		}

		private void OnValueKeyDown(object sender, KeyEventArgs e)
		{
			if ((selected == null || selected.ReadOnly) && e.KeyCode != Keys.Escape) return;
			if (e.KeyCode == Keys.Enter)
			{
				Accept(valueBox.Text);
				e.Handled = e.SuppressKeyPress = true;
			}
			else if (e.KeyCode == Keys.Escape)
			{
				// a first Escape gives back the shown value; once it is shown, Escape goes on to the frame (ends the running command)
				if (valueBox.Text == (selected?.Value ?? string.Empty)) Frame?.PreProcessKeyDown(new Substitutes.KeyEventArgs(Substitutes.Keys.Escape));
				else valueBox.Text = selected?.Value ?? string.Empty;
				e.Handled = e.SuppressKeyPress = true;
			}
		}
	}
}
