/*
 * Edits a DynamicLookupSettings object in place. The constructor loads its input keys, names,
 * formulas and numbers into two checked lists and a grid, and OK writes them back and then runs
 * the supplied apply callback. The grid's size columns follow columnKeys, which changes only when
 * the columns button is pressed; that handler rebuilds the columns and carries existing rows
 * across by key. Each row is recalculated through DynamicLookupExpressions.Calculate after an
 * edit, with results shown in tooltips and errors on the row. OK refuses to save while the checked
 * inputs differ from the grid columns.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

/// <summary>
/// 動的入力のルックアップ表を編集する。
/// </summary>
public sealed class DynamicLookupForm : Form
{
    /// <summary>
    /// Null only when the parameterless constructor is used; OK then does nothing.
    /// </summary>
    private DynamicLookupSettings? value;
    /// <summary>
    /// Set together with value, so OK can call it without a null check once value is present.
    /// </summary>
    private Action? apply;
    private IContainer? components;
    private TableLayoutPanel layout;
    private TableLayoutPanel inputPanel;
    private GroupBox inputGroup;
    private GroupBox nameMatchGroup;
    private FlowLayoutPanel inputHelp;
    private CheckedListBox inputList;
    private CheckedListBox nameMatchList;
    private Button columnsButton;
    private Label instructionLabel;
    private DataGridView grid;
    private FlowLayoutPanel options;
    private CheckBox readOnlyCheck;
    private Label customLabel;
    private TextBox customText;
    private FlowLayoutPanel buttons;
    private Button okButton;
    private Button cancelButton;
    /// <summary>
    /// Keys of grid columns 1..n in order, with column 0 holding the name; only SetColumns changes
    /// it, so it always matches the built columns.
    /// </summary>
    private string[] columnKeys = [];
    public DynamicLookupForm() => InitializeComponent();

    /// <summary>
    /// 説明文をparentの表示幅に合わせて折り返す。
    /// </summary>
    private void InputHelp_SizeChanged(object? sender, EventArgs e) => instructionLabel.MaximumSize = new Size(Math.Max(100, inputHelp.ClientSize.Width - 12), 0);

    /// <summary>
    /// 画面に表の現在値を表示する。
    /// </summary>
    public DynamicLookupForm(DynamicLookupSettings value, DynamicLookupInput[] inputs, Action apply) : this()
    {
        this.value = value;
        this.apply = apply;
        // Inputs must be in inputList before SetColumns runs, because column headers and
        // name-match items are looked up from these items.
        foreach (DynamicLookupInput input in inputs) inputList.Items.Add(input, value.InputKeys.Contains(input.Key));
        readOnlyCheck.Checked = value.ReadOnly;
        // A blank stored name falls back to the default text instead of leaving the box empty.
        customText.Text = string.IsNullOrWhiteSpace(value.UnmatchedName) ? DialogText.Get("カスタム") : value.UnmatchedName;
        SetColumns(value.InputKeys);
        // A null name-match list means every input key decides the name.
        SetNameMatchItems(value.InputKeys, value.NameMatchKeys ?? value.InputKeys);
        // Stored formula text takes precedence; without one, the number is shown in "G17" so it
        // parses back to the same double.
        for (int row = 0; row < value.Names.Length; row++) grid.Rows.Add(new object?[] { value.Names[row] }.Concat(value.Rows[row].Select((n, col) => value.Expressions?[row]?[col] ?? n.ToString("G17", CultureInfo.CurrentCulture))).ToArray());
        // Only the edited row is recalculated; the loop below previews the rows loaded here.
        grid.CellEndEdit += (_, e) => PreviewRow(e.RowIndex);
        for (int i = 0; i < value.Names.Length; i++) PreviewRow(i);
    }

    /// <summary>
    /// 寸法の表示列を作り直す。
    /// </summary>
    private void SetColumns(string[] keys)
    {
        // Mono's grid loses its new-row line when the columns are cleared under a current cell.
        grid.CurrentCell = null;
        // Clearing the columns also drops the rows, so each caller adds its rows again afterwards.
        grid.Columns.Clear();
        columnKeys = keys;
        grid.Columns.Add("lookupName", DialogText.Get("名前"));
        grid.Columns[0].SortMode = DataGridViewColumnSortMode.NotSortable;
        foreach (string key in keys)
        {
            // A key with no matching input still gets a column, headed by the key itself.
            string label = inputList.Items.Cast<DynamicLookupInput>().FirstOrDefault(i => i.Key == key)?.Label ?? key;
            int column = grid.Columns.Add(key, label);
            grid.Columns[column].SortMode = DataGridViewColumnSortMode.NotSortable;
        }
        bool noKeys = keys.Length == 0;
        // With no size columns, locking, custom names and name matching have no meaning, so they
        // are turned off.
        customLabel.Enabled = customText.Enabled = nameMatchGroup.Enabled = readOnlyCheck.Enabled = !noKeys;
        // The box is unticked as well as disabled, because OK saves its Checked state even when
        // there are no columns.
        if (noKeys) readOnlyCheck.Checked = false;
        instructionLabel.Text = noKeys ? DialogText.Get("寸法を選ばず、名前だけを登録できます。\r\n一覧から名前を選ぶと、部品属性の「名称」に反映します。図形の形状は変わりません。\r\n先頭の名前が初期値です。行を選びDeleteで削除できます。")
            : DialogText.Get("同じ行の列を使って計算できます（例：長さ*0.8、(長さ-5)/2）。計算結果はセルにマウスを置くと表示します。\r\n名称の判定から外した寸法は、単独で変更しても名前が変わりません。種類を選ぶと表の全寸法を反映します。");
    }

    private void SetNameMatchItems(string[] keys, IEnumerable<string> selected)
    {
        // The set only serves lookups, so duplicate keys in the selection make no difference.
        HashSet<string> names = selected.ToHashSet();
        nameMatchList.Items.Clear();
        foreach (string key in keys)
        {
            DynamicLookupInput? input = inputList.Items.Cast<DynamicLookupInput>().FirstOrDefault(i => i.Key == key);
            // A key with no matching input is left out of the list, so it can never be saved as a
            // name-match key.
            if (input != null) nameMatchList.Items.Add(input, names.Contains(key));
        }
        // Mono's list does not repaint an item put back at its place with its tick, so it looked unticked.
        nameMatchList.Invalidate();
    }
    /// <summary>
    /// 入力項目の一覧を表へ反映する。
    /// </summary>
    private void ColumnsButton_Click(object? sender, EventArgs e)
    {
        // Commits a pending edit before the cell values are copied, or it would be lost when the
        // columns are rebuilt.
        grid.EndEdit();
        // The new column order follows the order of the items in inputList, not the previous
        // column order.
        string[] newKeys = inputList.CheckedItems.Cast<DynamicLookupInput>().Select(i => i.Key).ToArray();
        object?[][] existing = grid.Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow).Select(r => r.Cells.Cast<DataGridViewCell>().Select(c => c.Value).ToArray()).ToArray();
        // Captured before SetColumns overwrites columnKeys. For example, with previous {A,B} and
        // new {B,C}, the row (n, a, b) is added back as (n, b, empty).
        string[] previous = columnKeys;
        // Name-match choices keep what the user had checked, and any key that was not a column
        // before is checked by default.
        string[] sources = nameMatchList.CheckedItems.Cast<DynamicLookupInput>().Select(i => i.Key).Concat(newKeys.Except(previous)).ToArray();
        SetColumns(newKeys);
        SetNameMatchItems(newKeys, sources);
        // Each kept row is rebuilt by key, not by position: the old cell sits at index + 1 because
        // column 0 holds the name, and a newly added key starts empty (null).
        foreach (object?[] row in existing) grid.Rows.Add(new object?[] { row[0] }.Concat(newKeys.Select(k => { int i = Array.IndexOf(previous, k); return i >= 0 ? row[i + 1] : null; })).ToArray());
        // The rows are re-added in their old order, so index i of existing is previewed as grid
        // row i.
        for (int i = 0; i < existing.Length; i++) PreviewRow(i);
    }

    /// <summary>
    /// 入力した式を本式へ保存し、成功したら画面を閉じる。
    /// </summary>
    private void OkButton_Click(object? sender, EventArgs e)
    {
        // Without settings to write to, the dialog simply stays open.
        if (value == null) return;
        try
        {
            // Commits the cell still being edited so its text is included in what is saved.
            grid.EndEdit();
            HashSet<string> visibleKeys = inputList.CheckedItems.Cast<DynamicLookupInput>().Select(i => i.Key).ToHashSet();
            // The grid columns must match the checked inputs, so that names, formulas and keys are
            // saved together.
            if (!visibleKeys.SetEquals(columnKeys)) throw new ArgumentException(DialogText.Get("変更した入力項目を「入力項目を反映」で表に反映してください。"));
            DataGridViewRow[] rows = grid.Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow).ToArray();
            var names = rows.Select(r => Convert.ToString(r.Cells[0].Value)).ToArray();
            var expressions = rows.Select(r => r.Cells.Cast<DataGridViewCell>().Skip(1).Select(c => Convert.ToString(c.Value)).ToArray()).ToArray();
            // Everything that can fail is worked out before any field of value is assigned, so a
            // rejected table leaves the settings unchanged.
            var calculated = DynamicLookupExpressions.Calculate(expressions, columnKeys.Select(k => grid.Columns[k].HeaderText).ToArray(), columnKeys, out _);
            value.InputKeys = columnKeys;
            value.NameMatchKeys = nameMatchList.CheckedItems.Cast<DynamicLookupInput>().Select(i => i.Key).ToArray();
            value.Names = names;
            value.Expressions = expressions;
            value.Rows = calculated;
            value.ReadOnly = readOnlyCheck.Checked;
            value.UnmatchedName = customText.Text;
            // The dialog closes only after apply returns; an ArgumentException or
            // InvalidOperationException thrown by apply is reported below and keeps it open.
            apply!();
            DialogResult = DialogResult.OK;
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidOperationException)
        {
            // The message is shown over this form, and the dialog stays open so the table can be
            // corrected.
            MessageBox.Show(this, ex.Message, DialogText.Get("ルックアップ表を確認してください"));
        }
    }

    /// <summary>
    /// Evaluates one row on its own as a one-row table, using the text typed in its cells.
    /// </summary>
    private void PreviewRow(int rowIndex)
    {
        // Skips the new-row placeholder, and rows when there are no size columns to calculate.
        if (rowIndex < 0 || grid.Rows[rowIndex].IsNewRow || columnKeys.Length == 0) return;
        DataGridViewRow row = grid.Rows[rowIndex];
        try
        {
            DataGridViewCell[] cells = row.Cells.Cast<DataGridViewCell>().Skip(1).ToArray();
            // Header labels are passed alongside keys so formulas can refer to columns by their
            // visible names.
            double[] values = DynamicLookupExpressions.Calculate([cells.Select(c => Convert.ToString(c.Value) ?? "").ToArray()], columnKeys.Select(k => grid.Columns[k].HeaderText).ToArray(), columnKeys, out _)[0];
            // A success clears any error left by an earlier failed attempt on the same row.
            row.ErrorText = "";
            // "G12" rounds away binary noise for display, so a result of 0.1+0.2 shows as 0.3
            // rather than 0.30000000000000004.
            for (int i = 0; i < cells.Length; i++) cells[i].ToolTipText = DialogText.Get("計算結果: ") + values[i].ToString("G12", CultureInfo.CurrentCulture);
        }
        catch (ArgumentException exception)
        {
            // An invalid formula marks the whole row and shows the message on every cell instead
            // of a result.
            row.ErrorText = exception.Message;
            foreach (DataGridViewCell cell in row.Cells) cell.ToolTipText = exception.Message;
        }
    }
    protected override void Dispose(bool disposing) { if (disposing) components?.Dispose(); base.Dispose(disposing); }
    /// <summary>
    /// Builds a four-row layout: the input panel at a fixed 170 height, the grid taking the
    /// remaining space, then the options and the buttons. Captions come from the form's resources.
    /// </summary>
    private void InitializeComponent()
	{
		ComponentResourceManager resources = new ComponentResourceManager(typeof(DynamicLookupForm));
		layout = new TableLayoutPanel();
			inputPanel = new TableLayoutPanel();
			inputGroup = new GroupBox();
			inputList = new CheckedListBox();
			nameMatchGroup = new GroupBox();
			nameMatchList = new CheckedListBox();
			inputHelp = new FlowLayoutPanel();
			columnsButton = new Button();
			instructionLabel = new Label();
			grid = new DataGridView();
			options = new FlowLayoutPanel();
			readOnlyCheck = new CheckBox();
			customLabel = new Label();
			customText = new TextBox();
			buttons = new FlowLayoutPanel();
			cancelButton = new Button();
			okButton = new Button();
			layout.SuspendLayout();
			inputPanel.SuspendLayout();
			inputGroup.SuspendLayout();
			nameMatchGroup.SuspendLayout();
			inputHelp.SuspendLayout();
			((ISupportInitialize)grid).BeginInit();
			options.SuspendLayout();
			buttons.SuspendLayout();
			SuspendLayout();

			layout.ColumnCount = 1;
			layout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
			layout.Controls.Add(inputPanel, 0, 0);
			layout.Controls.Add(grid, 0, 1);
			layout.Controls.Add(options, 0, 2);
			layout.Controls.Add(buttons, 0, 3);
			layout.Dock = DockStyle.Fill;
			layout.Location = new Point(0, 0);
			layout.Name = "layout";
			layout.Padding = new Padding(10);
			layout.RowCount = 4;
			layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 170f));
			layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
			layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 38f));
			layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 36f));
			layout.Size = new Size(900, 610);
			layout.TabIndex = 0;

			inputPanel.ColumnCount = 3;
			inputPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 29f));
			inputPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 29f));
			inputPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 42f));
			inputPanel.Controls.Add(inputGroup, 0, 0);
			inputPanel.Controls.Add(nameMatchGroup, 1, 0);
			inputPanel.Controls.Add(inputHelp, 2, 0);
			inputPanel.Dock = DockStyle.Fill;
			inputPanel.Location = new Point(13, 13);
			inputPanel.Name = "inputPanel";
			inputPanel.RowCount = 1;
			inputPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
			inputPanel.Size = new Size(874, 164);
			inputPanel.TabIndex = 0;
			inputGroup.Controls.Add(inputList);
			inputGroup.Dock = DockStyle.Fill;
			inputGroup.Location = new Point(3, 3);
			inputGroup.Name = "inputGroup";
			inputGroup.Size = new Size(247, 158);
			inputGroup.TabIndex = 0;
			inputGroup.TabStop = false;
			inputGroup.Text = resources.GetString("inputGroup.Text");
			inputList.CheckOnClick = true;
			inputList.Dock = DockStyle.Fill;
			inputList.Location = new Point(3, 19);
			inputList.Name = "inputList";
			inputList.Size = new Size(241, 136);
			inputList.TabIndex = 0;
			nameMatchGroup.Controls.Add(nameMatchList);
			nameMatchGroup.Dock = DockStyle.Fill;
			nameMatchGroup.Location = new Point(256, 3);
			nameMatchGroup.Name = "nameMatchGroup";
			nameMatchGroup.Size = new Size(247, 158);
			nameMatchGroup.TabIndex = 1;
			nameMatchGroup.TabStop = false;
			nameMatchGroup.Text = resources.GetString("nameMatchGroup.Text");
			nameMatchList.CheckOnClick = true;
			nameMatchList.Dock = DockStyle.Fill;
			nameMatchList.Location = new Point(3, 19);
			nameMatchList.Name = "nameMatchList";
			nameMatchList.Size = new Size(241, 136);
			nameMatchList.TabIndex = 0;
			inputHelp.AutoScroll = true;
			inputHelp.Controls.Add(columnsButton);
			inputHelp.Controls.Add(instructionLabel);
			inputHelp.Dock = DockStyle.Fill;
			inputHelp.FlowDirection = FlowDirection.TopDown;
			inputHelp.Location = new Point(509, 3);
			inputHelp.Name = "inputHelp";
			inputHelp.Size = new Size(362, 158);
			inputHelp.TabIndex = 2;
			inputHelp.WrapContents = false;
			inputHelp.SizeChanged += InputHelp_SizeChanged;
			columnsButton.AutoSize = true;
			columnsButton.Location = new Point(3, 3);
			columnsButton.Name = "columnsButton";
			columnsButton.Size = new Size(98, 25);
			columnsButton.TabIndex = 0;
			columnsButton.Text = resources.GetString("columnsButton.Text");
			columnsButton.Click += ColumnsButton_Click;
			instructionLabel.AutoSize = true;
			instructionLabel.Location = new Point(3, 31);
			instructionLabel.MaximumSize = new Size(330, 0);
			instructionLabel.Name = "instructionLabel";
			instructionLabel.Size = new Size(322, 60);
			instructionLabel.TabIndex = 1;
			instructionLabel.Text = resources.GetString("instructionLabel.Text");
			grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
			grid.Dock = DockStyle.Fill;
			grid.Location = new Point(13, 183);
			grid.Name = "grid";
			grid.RowHeadersWidth = 45;
			grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			grid.Size = new Size(874, 340);
			grid.TabIndex = 1;
			options.AutoScroll = true;
			options.Controls.Add(readOnlyCheck);
			options.Controls.Add(customLabel);
			options.Controls.Add(customText);
			options.Dock = DockStyle.Fill;
			options.Location = new Point(13, 529);
			options.Name = "options";
			options.Size = new Size(874, 32);
			options.TabIndex = 2;
			readOnlyCheck.AutoSize = true;
			readOnlyCheck.Location = new Point(3, 3);
			readOnlyCheck.Name = "readOnlyCheck";
			readOnlyCheck.Size = new Size(239, 19);
			readOnlyCheck.TabIndex = 0;
			readOnlyCheck.Text = resources.GetString("readOnlyCheck.Text");
			customLabel.AutoSize = true;
			customLabel.Location = new Point(248, 0);
			customLabel.Name = "customLabel";
			customLabel.Size = new Size(71, 15);
			customLabel.TabIndex = 1;
			customLabel.Text = resources.GetString("customLabel.Text");
			customText.Location = new Point(325, 3);
			customText.Name = "customText";
			customText.Size = new Size(150, 23);
			customText.TabIndex = 2;
			customText.Text = resources.GetString("customText.Text");
			buttons.Controls.Add(cancelButton);
			buttons.Controls.Add(okButton);
			buttons.Dock = DockStyle.Fill;
			buttons.FlowDirection = FlowDirection.RightToLeft;
			buttons.Location = new Point(13, 567);
			buttons.Name = "buttons";
			buttons.Size = new Size(874, 30);
			buttons.TabIndex = 3;
			cancelButton.AutoSize = true;
			cancelButton.DialogResult = DialogResult.Cancel;
			cancelButton.Location = new Point(796, 3);
			cancelButton.Name = "cancelButton";
			cancelButton.Size = new Size(75, 25);
			cancelButton.TabIndex = 0;
			cancelButton.Text = resources.GetString("cancelButton.Text");
			okButton.AutoSize = true;
			okButton.Location = new Point(715, 3);
			okButton.Name = "okButton";
			okButton.Size = new Size(75, 25);
			okButton.TabIndex = 1;
			okButton.Text = resources.GetString("okButton.Text");
			okButton.Click += OkButton_Click;
			AcceptButton = okButton;
			AutoScaleDimensions = new SizeF(96F, 96F);
			AutoScaleMode = AutoScaleMode.Dpi;
			CancelButton = cancelButton;
			ClientSize = new Size(900, 610);
			Controls.Add(layout);
			Icon = ((Icon)(resources.GetObject("$this.Icon")));
			MinimumSize = new Size(760, 540);
			Name = "DynamicLookupForm";
			StartPosition = FormStartPosition.CenterParent;
			Text = resources.GetString("$this.Text");
			layout.ResumeLayout(false);
			inputPanel.ResumeLayout(false);
			inputGroup.ResumeLayout(false);
			nameMatchGroup.ResumeLayout(false);
			inputHelp.ResumeLayout(false);
			inputHelp.PerformLayout();
			((ISupportInitialize)grid).EndInit();
			options.ResumeLayout(false);
			options.PerformLayout();
			buttons.ResumeLayout(false);
			buttons.PerformLayout();
			ResumeLayout(false);
	}
}
