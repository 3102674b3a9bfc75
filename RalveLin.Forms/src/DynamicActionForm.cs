/*
 * Edits a DynamicActionSettings object in place through a dialog. The three-argument constructor
 * copies each setting into text boxes, an axis list, two checkboxes and a grid of parameter
 * targets. It enables each control from the action kind string and the parameter kind. OK parses
 * every field back with DynamicParameterForm.Number and writes the results into that same object.
 * The dialog closes with OK only when every parse succeeds; otherwise it shows the error and stays
 * open, so callers read the results from the object they passed in.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms;

/// <summary>
/// A dynamic block action's parameters: how it reads its driving parameter
/// and what the action does on top of that.
/// </summary>
public sealed class DynamicActionForm : Form
{
    /// <summary>
    /// Only builds the controls; value stays null, so a form made this way never accepts OK.
    /// </summary>
    public DynamicActionForm()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Example: kind "BlockArrayAction" with a Distance parameter enables column and row offsets.
    /// It disables the axis, multiplier, angle, both base X/Y fields, the base-point include box
    /// and the target grid.
    /// </summary>
    public DynamicActionForm(DynamicActionSettings value, string kind, DynamicParameterKind parameter,
        DynamicParameterTargetOption[] targets = null)
        : this()
    {
        // Keeps the caller's reference rather than a copy, because OkButton_Click writes straight
        // into it.
        this.value = value;
        Text = DialogText.Get(DynamicBlockEditSession.KindLabel(kind)) + DialogText.Get("の設定");
        axisChoice.SelectedItem = value.Axis;
        // Every numeric field is filled here, even ones disabled below, so Number can still parse
        // them on OK.
        columnText.Text = FormatNumber(value.ColumnOffset);
        rowText.Text = FormatNumber(value.RowOffset);
        multiplierText.Text = FormatNumber(value.DistanceMultiplier);
        angleText.Text = FormatNumber(value.AngleOffset);
        baseXText.Text = FormatNumber(value.BasePoint.x);
        baseYText.Text = FormatNumber(value.BasePoint.y);
        // These three kinds share the axis list (Distance parameter only), the multiplier and the
        // angle offset.
        bool scaleFamily = kind == "BlockMoveAction" || kind == "BlockStretchAction" || kind == "BlockPolarStretchAction";
        axisChoice.Enabled = scaleFamily && parameter == DynamicParameterKind.Distance;
        columnText.Enabled = kind == "BlockArrayAction";
        // Row offset needs a distance parameter as well as an array action; column offset needs
        // only the array action.
        rowText.Enabled = columnText.Enabled && parameter == DynamicParameterKind.Distance;
        multiplierText.Enabled = angleText.Enabled = scaleFamily;
        // Only these two kinds offer the parameter-base option; its state then drives whether base
        // X/Y can be edited.
        parameterBaseCheck.Enabled = kind == "BlockScaleAction" || kind == "BlockRotationAction";
        parameterBaseCheck.Checked = value.UseParameterBase;
        // Syncs the base-point fields with the checkbox now, because setting Checked to a value it
        // already holds raises no CheckedChanged.
        ParameterBaseCheck_CheckedChanged(this, EventArgs.Empty);
        includeBasePointCheck.Enabled = kind != "BlockArrayAction";
        includeBasePointCheck.Checked = value.IncludeBasePoint;
        // A null targets array leaves the grid empty and disabled, so OK keeps the stored targets.
        parameterTargets.Enabled = kind != "BlockArrayAction" && targets != null;
        if (targets != null)
        {
            foreach (DynamicParameterTargetOption target in targets)
            {
                // If the saved list holds the same id more than once, only the first entry is
                // used.
                DynamicActionParameterTarget saved = value.ParameterTargets == null
                    ? null
                    : value.ParameterTargets.FirstOrDefault(t => t.ParameterId == target.Id);
                // A parameter with no saved entry comes in unticked with part whole; the chain
                // flag is shown in the name text only.
                int rowIndex = parameterTargets.Rows.Add(
                    saved != null, target.Label + " / " + DialogText.Get(target.ChainActions ? "はい" : "いいえ"),
                    saved != null && saved.Part == DynamicParameterTargetPart.First ? "始点"
                        : (saved != null && saved.Part == DynamicParameterTargetPart.Second ? "終点" : "全体"));
                // The option is kept on the row so OK can recover its Id without parsing the name
                // text.
                DataGridViewRow row = parameterTargets.Rows[rowIndex];
                row.Tag = target;
                // Column index 2 is targetPart, whose items must match the part strings compared
                // here and in OK.
                DataGridViewComboBoxCell partCell = (DataGridViewComboBoxCell)row.Cells[2];
                // Start and end parts are offered only for stretch and polar stretch on a
                // parameter with more than one point; every other row is pinned to whole.
                if (kind != "BlockStretchAction" && kind != "BlockPolarStretchAction" || target.SinglePoint)
                {
                    // This overwrites a saved start or end part loaded just above, so such a row
                    // is saved as whole on OK.
                    partCell.Items.Clear();
                    partCell.Items.Add("全体");
                    partCell.Value = "全体";
                    partCell.ReadOnly = true;
                }

                // Runs after the items are final, so single-item cells are localized too.
                DialogLocalization.LocalizeChoices(partCell);
            }
        }
    }

    /// <summary>
    /// Runs from the constructor once and then on every user toggle of the checkbox.
    /// </summary>
    private void ParameterBaseCheck_CheckedChanged(object sender, EventArgs e)
    {
        // Base X/Y stay editable only where the parameter-base option applies and is off; for
        // actions without the option they are always disabled.
        baseXText.Enabled = baseYText.Enabled = parameterBaseCheck.Enabled && !parameterBaseCheck.Checked;
    }

    /// <summary>
    /// Fields are written in declaration order; the targets, both checkboxes and DialogResult are
    /// set only after every number parses.
    /// </summary>
    private void OkButton_Click(object sender, EventArgs e)
    {
        // The parameterless constructor leaves value null, so OK then only does nothing and the
        // dialog does not close with OK.
        if (value == null) return;
        // Number may throw ArgumentException partway through, leaving earlier fields already
        // written to value while the dialog stays open.
        try
        {
            // Takes the shown text, so a value absent from XY, X and Y at load leaves the list
            // unselected and saves an empty axis.
            value.Axis = axisChoice.Text;
            value.ColumnOffset = DynamicParameterForm.Number(columnText.Text);
            value.RowOffset = DynamicParameterForm.Number(rowText.Text);
            value.DistanceMultiplier = DynamicParameterForm.Number(multiplierText.Text);
            value.AngleOffset = DynamicParameterForm.Number(angleText.Text);
            // The base point is stored as a 2D point with z fixed at 0.
            value.BasePoint = new GeoPoint(DynamicParameterForm.Number(baseXText.Text),
                DynamicParameterForm.Number(baseYText.Text), 0);
            // Commits an in-progress cell edit so a checkbox or part choice still being edited is
            // read below.
            parameterTargets.EndEdit();
            // When the grid is disabled the stored targets are left as they were, not cleared; a
            // grid with no ticked rows stores an empty array.
            if (parameterTargets.Enabled)
                value.ParameterTargets = parameterTargets.Rows.Cast<DataGridViewRow>()
                    .Where(r => Equals(r.Cells[0].Value, true))
                    .Select(r => new DynamicActionParameterTarget
                    {
                        ParameterId = ((DynamicParameterTargetOption)r.Tag).Id,
                        Part = Convert.ToString(r.Cells[2].Value) == "始点" ? DynamicParameterTargetPart.First
                            : (Convert.ToString(r.Cells[2].Value) == "終点" ? DynamicParameterTargetPart.Second : DynamicParameterTargetPart.Whole)
                    }).ToArray();
            value.UseParameterBase = parameterBaseCheck.Checked;
            value.IncludeBasePoint = includeBasePointCheck.Checked;
            // Setting DialogResult on a modal form closes it and returns OK to ShowDialog.
            DialogResult = DialogResult.OK;
        }
        catch (ArgumentException ex)
        {
            // The exception text is shown as-is, so Number's message is what the user reads.
            MessageBox.Show(this, ex.Message, DialogText.Get("入力を確認してください"));
        }
    }

    /// <summary>
    /// Disposes the designer container only on explicit disposal, then lets the base form release
    /// its controls.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
            components?.Dispose();
        base.Dispose(disposing);
    }

    #region Designer
    /// <summary>
    /// Shared by the constructor and OkButton_Click; null when the parameterless constructor was
    /// used.
    /// </summary>
    private DynamicActionSettings value;
    private System.ComponentModel.IContainer components = null;

    private System.Windows.Forms.TableLayoutPanel fields;
    private System.Windows.Forms.FlowLayoutPanel buttons;
    private System.Windows.Forms.Button okButton;
    private System.Windows.Forms.Button cancelButton;
    private System.Windows.Forms.ComboBox axisChoice;
    private System.Windows.Forms.CheckBox parameterBaseCheck;
    private System.Windows.Forms.CheckBox includeBasePointCheck;
    private System.Windows.Forms.Label targetsLabel;
    private System.Windows.Forms.DataGridView parameterTargets;
    private System.Windows.Forms.DataGridViewCheckBoxColumn targetUse;
    private System.Windows.Forms.DataGridViewTextBoxColumn targetName;
    private System.Windows.Forms.DataGridViewComboBoxColumn targetPart;
    private System.Windows.Forms.Label axisLabel;
    private System.Windows.Forms.Label hintLabel;
    private System.Windows.Forms.TextBox columnText;
    private System.Windows.Forms.Label columnTextLabel;
    private System.Windows.Forms.TextBox rowText;
    private System.Windows.Forms.Label rowTextLabel;
    private System.Windows.Forms.TextBox multiplierText;
    private System.Windows.Forms.Label multiplierTextLabel;
    private System.Windows.Forms.TextBox angleText;
    private System.Windows.Forms.Label angleTextLabel;
    private System.Windows.Forms.TextBox baseXText;
    private System.Windows.Forms.Label baseXTextLabel;
    private System.Windows.Forms.TextBox baseYText;
    private System.Windows.Forms.Label baseYTextLabel;

    /// <summary>
    /// Lays out one label and editor pair per row for rows 0 to 6, the checkboxes in rows 7 and 8,
    /// then the hint, the grid heading and the grid. Labels and headers come from the form's
    /// resources. Enter triggers OK through AcceptButton, and Cancel closes the dialog through its
    /// DialogResult.
    /// </summary>
    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DynamicActionForm));
        fields = new System.Windows.Forms.TableLayoutPanel();
        axisLabel = new System.Windows.Forms.Label();
        axisChoice = new System.Windows.Forms.ComboBox();
        columnTextLabel = new System.Windows.Forms.Label();
        columnText = new System.Windows.Forms.TextBox();
        rowTextLabel = new System.Windows.Forms.Label();
        rowText = new System.Windows.Forms.TextBox();
        multiplierTextLabel = new System.Windows.Forms.Label();
        multiplierText = new System.Windows.Forms.TextBox();
        angleTextLabel = new System.Windows.Forms.Label();
        angleText = new System.Windows.Forms.TextBox();
        baseXTextLabel = new System.Windows.Forms.Label();
        baseXText = new System.Windows.Forms.TextBox();
        baseYTextLabel = new System.Windows.Forms.Label();
        baseYText = new System.Windows.Forms.TextBox();
        parameterBaseCheck = new System.Windows.Forms.CheckBox();
        includeBasePointCheck = new System.Windows.Forms.CheckBox();
        targetsLabel = new System.Windows.Forms.Label();
        parameterTargets = new System.Windows.Forms.DataGridView();
        targetUse = new System.Windows.Forms.DataGridViewCheckBoxColumn();
        targetName = new System.Windows.Forms.DataGridViewTextBoxColumn();
        targetPart = new System.Windows.Forms.DataGridViewComboBoxColumn();
        hintLabel = new System.Windows.Forms.Label();
        buttons = new System.Windows.Forms.FlowLayoutPanel();
        cancelButton = new System.Windows.Forms.Button();
        okButton = new System.Windows.Forms.Button();
        fields.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)parameterTargets).BeginInit();
        buttons.SuspendLayout();
        SuspendLayout();
        // 
        // fields
        // 
        fields.AutoScroll = true;
        fields.ColumnCount = 2;
        fields.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 220F));
        fields.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        fields.Controls.Add(axisLabel, 0, 0);
        fields.Controls.Add(axisChoice, 1, 0);
        fields.Controls.Add(columnTextLabel, 0, 1);
        fields.Controls.Add(columnText, 1, 1);
        fields.Controls.Add(rowTextLabel, 0, 2);
        fields.Controls.Add(rowText, 1, 2);
        fields.Controls.Add(multiplierTextLabel, 0, 3);
        fields.Controls.Add(multiplierText, 1, 3);
        fields.Controls.Add(angleTextLabel, 0, 4);
        fields.Controls.Add(angleText, 1, 4);
        fields.Controls.Add(baseXTextLabel, 0, 5);
        fields.Controls.Add(baseXText, 1, 5);
        fields.Controls.Add(baseYTextLabel, 0, 6);
        fields.Controls.Add(baseYText, 1, 6);
        fields.Controls.Add(parameterBaseCheck, 0, 7);
        fields.Controls.Add(includeBasePointCheck, 0, 8);
        fields.Controls.Add(targetsLabel, 0, 10);
        fields.Controls.Add(parameterTargets, 0, 11);
        fields.Controls.Add(hintLabel, 0, 9);
        fields.Dock = System.Windows.Forms.DockStyle.Fill;
        fields.Location = new System.Drawing.Point(0, 0);
        fields.Name = "fields";
        fields.Padding = new System.Windows.Forms.Padding(12);
        fields.RowCount = 12;
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28F));
        fields.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 132F));
        fields.Size = new System.Drawing.Size(570, 544);
        fields.TabIndex = 0;
        // 
        // axisLabel
        // 
        axisLabel.AutoSize = true;
        axisLabel.Location = new System.Drawing.Point(15, 12);
        axisLabel.Name = "axisLabel";
        axisLabel.Size = new System.Drawing.Size(79, 15);
        axisLabel.TabIndex = 0;
        axisLabel.Text = resources.GetString("axisLabel.Text");
        // 
        // axisChoice
        // 
        axisChoice.Dock = System.Windows.Forms.DockStyle.Fill;
        axisChoice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
        axisChoice.Items.AddRange(new object[] {
            "XY",
            "X",
            "Y"});
        axisChoice.Location = new System.Drawing.Point(235, 15);
        axisChoice.Name = "axisChoice";
        axisChoice.Size = new System.Drawing.Size(320, 23);
        axisChoice.TabIndex = 1;
        // 
        // columnTextLabel
        // 
        columnTextLabel.AutoSize = true;
        columnTextLabel.Location = new System.Drawing.Point(15, 48);
        columnTextLabel.Name = "columnTextLabel";
        columnTextLabel.Size = new System.Drawing.Size(127, 15);
        columnTextLabel.TabIndex = 2;
        columnTextLabel.Text = resources.GetString("columnTextLabel.Text");
        // 
        // columnText
        // 
        columnText.Dock = System.Windows.Forms.DockStyle.Fill;
        columnText.Location = new System.Drawing.Point(235, 51);
        columnText.Name = "columnText";
        columnText.Size = new System.Drawing.Size(320, 23);
        columnText.TabIndex = 3;
        // 
        // rowTextLabel
        // 
        rowTextLabel.AutoSize = true;
        rowTextLabel.Location = new System.Drawing.Point(15, 84);
        rowTextLabel.Name = "rowTextLabel";
        rowTextLabel.Size = new System.Drawing.Size(127, 15);
        rowTextLabel.TabIndex = 4;
        rowTextLabel.Text = resources.GetString("rowTextLabel.Text");
        // 
        // rowText
        // 
        rowText.Dock = System.Windows.Forms.DockStyle.Fill;
        rowText.Location = new System.Drawing.Point(235, 87);
        rowText.Name = "rowText";
        rowText.Size = new System.Drawing.Size(320, 23);
        rowText.TabIndex = 5;
        // 
        // multiplierTextLabel
        // 
        multiplierTextLabel.AutoSize = true;
        multiplierTextLabel.Location = new System.Drawing.Point(15, 120);
        multiplierTextLabel.Name = "multiplierTextLabel";
        multiplierTextLabel.Size = new System.Drawing.Size(89, 15);
        multiplierTextLabel.TabIndex = 6;
        multiplierTextLabel.Text = resources.GetString("multiplierTextLabel.Text");
        // 
        // multiplierText
        // 
        multiplierText.Dock = System.Windows.Forms.DockStyle.Fill;
        multiplierText.Location = new System.Drawing.Point(235, 123);
        multiplierText.Name = "multiplierText";
        multiplierText.Size = new System.Drawing.Size(320, 23);
        multiplierText.TabIndex = 7;
        // 
        // angleTextLabel
        // 
        angleTextLabel.AutoSize = true;
        angleTextLabel.Location = new System.Drawing.Point(15, 156);
        angleTextLabel.Name = "angleTextLabel";
        angleTextLabel.Size = new System.Drawing.Size(125, 15);
        angleTextLabel.TabIndex = 8;
        angleTextLabel.Text = resources.GetString("angleTextLabel.Text");
        // 
        // angleText
        // 
        angleText.Dock = System.Windows.Forms.DockStyle.Fill;
        angleText.Location = new System.Drawing.Point(235, 159);
        angleText.Name = "angleText";
        angleText.Size = new System.Drawing.Size(320, 23);
        angleText.TabIndex = 9;
        // 
        // baseXTextLabel
        // 
        baseXTextLabel.AutoSize = true;
        baseXTextLabel.Location = new System.Drawing.Point(15, 192);
        baseXTextLabel.Name = "baseXTextLabel";
        baseXTextLabel.Size = new System.Drawing.Size(65, 15);
        baseXTextLabel.TabIndex = 10;
        baseXTextLabel.Text = resources.GetString("baseXTextLabel.Text");
        // 
        // baseXText
        // 
        baseXText.Dock = System.Windows.Forms.DockStyle.Fill;
        baseXText.Location = new System.Drawing.Point(235, 195);
        baseXText.Name = "baseXText";
        baseXText.Size = new System.Drawing.Size(320, 23);
        baseXText.TabIndex = 11;
        // 
        // baseYTextLabel
        // 
        baseYTextLabel.AutoSize = true;
        baseYTextLabel.Location = new System.Drawing.Point(15, 228);
        baseYTextLabel.Name = "baseYTextLabel";
        baseYTextLabel.Size = new System.Drawing.Size(65, 15);
        baseYTextLabel.TabIndex = 12;
        baseYTextLabel.Text = resources.GetString("baseYTextLabel.Text");
        // 
        // baseYText
        // 
        baseYText.Dock = System.Windows.Forms.DockStyle.Fill;
        baseYText.Location = new System.Drawing.Point(235, 231);
        baseYText.Name = "baseYText";
        baseYText.Size = new System.Drawing.Size(320, 23);
        baseYText.TabIndex = 13;
        // 
        // parameterBaseCheck
        // 
        parameterBaseCheck.AutoSize = true;
        fields.SetColumnSpan(parameterBaseCheck, 2);
        parameterBaseCheck.Location = new System.Drawing.Point(15, 267);
        parameterBaseCheck.Name = "parameterBaseCheck";
        parameterBaseCheck.Size = new System.Drawing.Size(152, 19);
        parameterBaseCheck.TabIndex = 14;
        parameterBaseCheck.Text = resources.GetString("parameterBaseCheck.Text");
        parameterBaseCheck.CheckedChanged += ParameterBaseCheck_CheckedChanged;
        // 
        // includeBasePointCheck
        // 
        includeBasePointCheck.AutoSize = true;
        fields.SetColumnSpan(includeBasePointCheck, 2);
        includeBasePointCheck.Location = new System.Drawing.Point(15, 303);
        includeBasePointCheck.Name = "includeBasePointCheck";
        includeBasePointCheck.Size = new System.Drawing.Size(212, 19);
        includeBasePointCheck.TabIndex = 15;
        includeBasePointCheck.Text = resources.GetString("includeBasePointCheck.Text");
        // 
        // targetsLabel
        // 
        targetsLabel.AutoSize = true;
        fields.SetColumnSpan(targetsLabel, 2);
        targetsLabel.Location = new System.Drawing.Point(15, 366);
        targetsLabel.Name = "targetsLabel";
        targetsLabel.Size = new System.Drawing.Size(277, 15);
        targetsLabel.TabIndex = 16;
        targetsLabel.Text = resources.GetString("targetsLabel.Text");
        // 
        // parameterTargets
        // 
        parameterTargets.AllowUserToAddRows = false;
        parameterTargets.AllowUserToDeleteRows = false;
        parameterTargets.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            targetUse,
            targetName,
            targetPart});
        fields.SetColumnSpan(parameterTargets, 2);
        parameterTargets.Dock = System.Windows.Forms.DockStyle.Fill;
        parameterTargets.Location = new System.Drawing.Point(15, 397);
        parameterTargets.Name = "parameterTargets";
        parameterTargets.RowHeadersVisible = false;
        parameterTargets.Size = new System.Drawing.Size(540, 132);
        parameterTargets.TabIndex = 17;
        // 
        // targetUse
        // 
        targetUse.HeaderText = resources.GetString("targetUse.HeaderText");
        targetUse.Name = "targetUse";
        targetUse.Width = 45;
        // 
        // targetName
        // 
        targetName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
        targetName.HeaderText = resources.GetString("targetName.HeaderText");
        targetName.Name = "targetName";
        targetName.ReadOnly = true;
        // 
        // targetPart
        // 
        targetPart.HeaderText = resources.GetString("targetPart.HeaderText");
        targetPart.Items.AddRange(new object[] {
            "全体",
            "始点",
            "終点"});
        targetPart.Name = "targetPart";
        targetPart.Width = 85;
        // 
        // hintLabel
        // 
        hintLabel.AutoSize = true;
        fields.SetColumnSpan(hintLabel, 2);
        hintLabel.Location = new System.Drawing.Point(15, 336);
        hintLabel.Name = "hintLabel";
        hintLabel.Size = new System.Drawing.Size(259, 15);
        hintLabel.TabIndex = 18;
        hintLabel.Text = resources.GetString("hintLabel.Text");
        // 
        // buttons
        // 
        buttons.Controls.Add(cancelButton);
        buttons.Controls.Add(okButton);
        buttons.Dock = System.Windows.Forms.DockStyle.Bottom;
        buttons.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
        buttons.Location = new System.Drawing.Point(0, 544);
        buttons.Name = "buttons";
        buttons.Size = new System.Drawing.Size(570, 44);
        buttons.TabIndex = 1;
        // 
        // cancelButton
        // 
        cancelButton.AutoSize = true;
        cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        cancelButton.Location = new System.Drawing.Point(492, 3);
        cancelButton.Name = "cancelButton";
        cancelButton.Size = new System.Drawing.Size(75, 25);
        cancelButton.TabIndex = 0;
        cancelButton.Text = resources.GetString("cancelButton.Text");
        // 
        // okButton
        // 
        okButton.AutoSize = true;
        okButton.Location = new System.Drawing.Point(411, 3);
        okButton.Name = "okButton";
        okButton.Size = new System.Drawing.Size(75, 25);
        okButton.TabIndex = 1;
        okButton.Text = resources.GetString("okButton.Text");
        okButton.Click += OkButton_Click;
        // 
        // DynamicActionForm
        // 
        AcceptButton = okButton;
        AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        CancelButton = cancelButton;
        ClientSize = new System.Drawing.Size(570, 588);
        Controls.Add(fields);
        Controls.Add(buttons);
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "DynamicActionForm";
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        Text = resources.GetString("$this.Text");
        fields.ResumeLayout(false);
        fields.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)parameterTargets).EndInit();
        buttons.ResumeLayout(false);
        buttons.PerformLayout();
        ResumeLayout(false);
    }

    /// <summary>
    /// G12 keeps twelve significant digits in the user's culture, e.g. 0.1 + 0.2 shows as 0.3
    /// rather than 0.30000000000000004.
    /// </summary>
    internal static string FormatNumber(double n) => n.ToString("G12", CultureInfo.CurrentCulture);
    #endregion
}
