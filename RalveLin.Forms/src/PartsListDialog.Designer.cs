using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace RalveLin.Forms
{
    partial class PartsListDialog
    {
        private IContainer components = null;
        private GroupBox settingsGroupBox;
        private TableLayoutPanel settingsTableLayoutPanel;
        private Label titleLabel;
        private TextBox titleTextBox;
        private Label textHeightLabel;
        private NumericUpDown textHeightNumericUpDown;
        private Label rowHeightLabel;
        private NumericUpDown rowHeightNumericUpDown;
        private CheckBox synchronizeCheckBox;
        private Label growthDirectionLabel;
        private ComboBox growthDirectionComboBox;
        private CheckBox showTitleCheckBox;
        private DataGridView partsDataGridView;
        private DataGridViewTextBoxColumn itemColumn;
        private DataGridViewTextBoxColumn partNumberColumn;
        private DataGridViewTextBoxColumn descriptionColumn;
        private DataGridViewTextBoxColumn manufacturerColumn;
        private DataGridViewTextBoxColumn supplierColumn;
        private DataGridViewTextBoxColumn materialColumn;
        private DataGridViewTextBoxColumn remarksColumn;
        private DataGridViewTextBoxColumn quantityColumn;
        private FlowLayoutPanel editButtonsFlowLayoutPanel;
        private Button reaggregateButton;
        private Button addButton;
        private Button deleteButton;
        private Button moveUpButton;
        private Button moveDownButton;
        private Button exportCsvButton;
        private CheckBox exportHiddenColumnsCheckBox;
        private FlowLayoutPanel dialogButtonsFlowLayoutPanel;
        private Button cancelButton;
        private Button okButton;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(PartsListDialog));
            this.settingsGroupBox = new GroupBox();
            this.settingsTableLayoutPanel = new TableLayoutPanel();
            this.titleLabel = new Label();
            this.titleTextBox = new TextBox();
            this.textHeightLabel = new Label();
            this.textHeightNumericUpDown = new NumericUpDown();
            this.rowHeightLabel = new Label();
            this.rowHeightNumericUpDown = new NumericUpDown();
            this.synchronizeCheckBox = new CheckBox();
            this.growthDirectionLabel = new Label();
            this.growthDirectionComboBox = new ComboBox();
            this.showTitleCheckBox = new CheckBox();
            this.partsDataGridView = new DataGridView();
            this.itemColumn = new DataGridViewTextBoxColumn();
            this.partNumberColumn = new DataGridViewTextBoxColumn();
            this.descriptionColumn = new DataGridViewTextBoxColumn();
            this.manufacturerColumn = new DataGridViewTextBoxColumn();
            this.supplierColumn = new DataGridViewTextBoxColumn();
            this.materialColumn = new DataGridViewTextBoxColumn();
            this.remarksColumn = new DataGridViewTextBoxColumn();
            this.quantityColumn = new DataGridViewTextBoxColumn();
            this.editButtonsFlowLayoutPanel = new FlowLayoutPanel();
            this.reaggregateButton = new Button();
            this.addButton = new Button();
            this.deleteButton = new Button();
            this.moveUpButton = new Button();
            this.moveDownButton = new Button();
            this.exportCsvButton = new Button();
            this.exportHiddenColumnsCheckBox = new CheckBox();
            this.dialogButtonsFlowLayoutPanel = new FlowLayoutPanel();
            this.cancelButton = new Button();
            this.okButton = new Button();
            this.settingsGroupBox.SuspendLayout();
            this.settingsTableLayoutPanel.SuspendLayout();
            ((ISupportInitialize)(this.textHeightNumericUpDown)).BeginInit();
            ((ISupportInitialize)(this.rowHeightNumericUpDown)).BeginInit();
            ((ISupportInitialize)(this.partsDataGridView)).BeginInit();
            this.editButtonsFlowLayoutPanel.SuspendLayout();
            this.dialogButtonsFlowLayoutPanel.SuspendLayout();
            this.SuspendLayout();

            this.settingsGroupBox.Controls.Add(this.settingsTableLayoutPanel);
            this.settingsGroupBox.Dock = DockStyle.Top;
            this.settingsGroupBox.Location = new System.Drawing.Point(10, 10);
            this.settingsGroupBox.Name = "settingsGroupBox";
            this.settingsGroupBox.Size = new System.Drawing.Size(864, 105);
            this.settingsGroupBox.TabIndex = 0;
            this.settingsGroupBox.TabStop = false;
            this.settingsGroupBox.Text = resources.GetString("settingsGroupBox.Text");

            this.settingsTableLayoutPanel.ColumnCount = 6;
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 70F));
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 80F));
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 90F));
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 80F));
            this.settingsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 90F));
            this.settingsTableLayoutPanel.Controls.Add(this.titleLabel, 0, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.titleTextBox, 1, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.textHeightLabel, 2, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.textHeightNumericUpDown, 3, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.rowHeightLabel, 4, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.rowHeightNumericUpDown, 5, 0);
            this.settingsTableLayoutPanel.Controls.Add(this.synchronizeCheckBox, 0, 1);
            this.settingsTableLayoutPanel.Controls.Add(this.growthDirectionLabel, 2, 1);
            this.settingsTableLayoutPanel.Controls.Add(this.growthDirectionComboBox, 3, 1);
            this.settingsTableLayoutPanel.Controls.Add(this.showTitleCheckBox, 4, 1);
            this.settingsTableLayoutPanel.Dock = DockStyle.Fill;
            this.settingsTableLayoutPanel.Location = new System.Drawing.Point(3, 19);
            this.settingsTableLayoutPanel.Name = "settingsTableLayoutPanel";
            this.settingsTableLayoutPanel.Padding = new Padding(6);
            this.settingsTableLayoutPanel.RowCount = 2;
            this.settingsTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.settingsTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.settingsTableLayoutPanel.Size = new System.Drawing.Size(858, 83);
            this.settingsTableLayoutPanel.TabIndex = 0;

            this.titleLabel.Anchor = AnchorStyles.Left;
            this.titleLabel.AutoSize = true;
            this.titleLabel.Location = new System.Drawing.Point(9, 16);
            this.titleLabel.Name = "titleLabel";
            this.titleLabel.Size = new System.Drawing.Size(31, 15);
            this.titleLabel.TabIndex = 0;
            this.titleLabel.Text = resources.GetString("titleLabel.Text");

            this.titleTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            this.titleTextBox.Location = new System.Drawing.Point(79, 12);
            this.titleTextBox.Name = "titleTextBox";
            this.titleTextBox.Size = new System.Drawing.Size(430, 23);
            this.titleTextBox.TabIndex = 1;

            this.textHeightLabel.Anchor = AnchorStyles.Left;
            this.textHeightLabel.AutoSize = true;
            this.textHeightLabel.Location = new System.Drawing.Point(515, 16);
            this.textHeightLabel.Name = "textHeightLabel";
            this.textHeightLabel.Size = new System.Drawing.Size(51, 15);
            this.textHeightLabel.TabIndex = 2;
            this.textHeightLabel.Text = resources.GetString("textHeightLabel.Text");

            this.textHeightNumericUpDown.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            this.textHeightNumericUpDown.DecimalPlaces = 2;
            this.textHeightNumericUpDown.Increment = new decimal(new int[] { 25, 0, 0, 131072 });
            this.textHeightNumericUpDown.Location = new System.Drawing.Point(595, 12);
            this.textHeightNumericUpDown.Minimum = new decimal(new int[] { 1, 0, 0, 65536 });
            this.textHeightNumericUpDown.Name = "textHeightNumericUpDown";
            this.textHeightNumericUpDown.Size = new System.Drawing.Size(84, 23);
            this.textHeightNumericUpDown.TabIndex = 3;
            this.textHeightNumericUpDown.Value = new decimal(new int[] { 3, 0, 0, 0 });

            this.rowHeightLabel.Anchor = AnchorStyles.Left;
            this.rowHeightLabel.AutoSize = true;
            this.rowHeightLabel.Location = new System.Drawing.Point(685, 16);
            this.rowHeightLabel.Name = "rowHeightLabel";
            this.rowHeightLabel.Size = new System.Drawing.Size(39, 15);
            this.rowHeightLabel.TabIndex = 4;
            this.rowHeightLabel.Text = resources.GetString("rowHeightLabel.Text");

            this.rowHeightNumericUpDown.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            this.rowHeightNumericUpDown.DecimalPlaces = 2;
            this.rowHeightNumericUpDown.Increment = new decimal(new int[] { 25, 0, 0, 131072 });
            this.rowHeightNumericUpDown.Location = new System.Drawing.Point(765, 12);
            this.rowHeightNumericUpDown.Maximum = new decimal(new int[] { 200, 0, 0, 0 });
            this.rowHeightNumericUpDown.Minimum = new decimal(new int[] { 1, 0, 0, 65536 });
            this.rowHeightNumericUpDown.Name = "rowHeightNumericUpDown";
            this.rowHeightNumericUpDown.Size = new System.Drawing.Size(84, 23);
            this.rowHeightNumericUpDown.TabIndex = 5;
            this.rowHeightNumericUpDown.Value = new decimal(new int[] { 6, 0, 0, 0 });

            this.synchronizeCheckBox.Anchor = AnchorStyles.Left;
            this.synchronizeCheckBox.AutoSize = true;
            this.settingsTableLayoutPanel.SetColumnSpan(this.synchronizeCheckBox, 2);
            this.synchronizeCheckBox.Location = new System.Drawing.Point(9, 49);
            this.synchronizeCheckBox.Name = "synchronizeCheckBox";
            this.synchronizeCheckBox.Size = new System.Drawing.Size(169, 19);
            this.synchronizeCheckBox.TabIndex = 6;
            this.synchronizeCheckBox.Text = resources.GetString("synchronizeCheckBox.Text");
            this.synchronizeCheckBox.UseVisualStyleBackColor = true;

            this.growthDirectionLabel.Anchor = AnchorStyles.Left;
            this.growthDirectionLabel.AutoSize = true;
            this.growthDirectionLabel.Location = new System.Drawing.Point(515, 51);
            this.growthDirectionLabel.Name = "growthDirectionLabel";
            this.growthDirectionLabel.Size = new System.Drawing.Size(55, 15);
            this.growthDirectionLabel.TabIndex = 7;
            this.growthDirectionLabel.Text = resources.GetString("growthDirectionLabel.Text");

            this.growthDirectionComboBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            this.growthDirectionComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            this.growthDirectionComboBox.FormattingEnabled = true;
            this.growthDirectionComboBox.Items.AddRange(new object[] {
                resources.GetString("growthDirectionComboBox.Items0"),
                resources.GetString("growthDirectionComboBox.Items1")});
            this.growthDirectionComboBox.Location = new System.Drawing.Point(595, 47);
            this.growthDirectionComboBox.Name = "growthDirectionComboBox";
            this.growthDirectionComboBox.Size = new System.Drawing.Size(84, 23);
            this.growthDirectionComboBox.TabIndex = 8;

            this.showTitleCheckBox.Anchor = AnchorStyles.Left;
            this.showTitleCheckBox.AutoSize = true;
            this.settingsTableLayoutPanel.SetColumnSpan(this.showTitleCheckBox, 2);
            this.showTitleCheckBox.Location = new System.Drawing.Point(685, 49);
            this.showTitleCheckBox.Name = "showTitleCheckBox";
            this.showTitleCheckBox.Size = new System.Drawing.Size(83, 19);
            this.showTitleCheckBox.TabIndex = 9;
            this.showTitleCheckBox.Text = resources.GetString("showTitleCheckBox.Text");
            this.showTitleCheckBox.UseVisualStyleBackColor = true;

            this.partsDataGridView.AllowUserToAddRows = false;
            this.partsDataGridView.AllowUserToDeleteRows = false;
            this.partsDataGridView.AllowUserToOrderColumns = true;
            this.partsDataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.partsDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.partsDataGridView.Columns.AddRange(new DataGridViewColumn[] {
                this.itemColumn, this.partNumberColumn, this.descriptionColumn, this.manufacturerColumn,
                this.supplierColumn, this.materialColumn, this.remarksColumn, this.quantityColumn});
            this.partsDataGridView.Dock = DockStyle.Fill;
            this.partsDataGridView.Location = new System.Drawing.Point(10, 115);
            this.partsDataGridView.Name = "partsDataGridView";
            this.partsDataGridView.RowHeadersWidth = 32;
            this.partsDataGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.partsDataGridView.Size = new System.Drawing.Size(864, 390);
            this.partsDataGridView.TabIndex = 1;

            this.itemColumn.FillWeight = 55F;
            this.itemColumn.HeaderText = resources.GetString("itemColumn.HeaderText");
            this.itemColumn.Name = "itemColumn";
            this.partNumberColumn.FillWeight = 110F;
            this.partNumberColumn.HeaderText = resources.GetString("partNumberColumn.HeaderText");
            this.partNumberColumn.Name = "partNumberColumn";
            this.descriptionColumn.FillWeight = 220F;
            this.descriptionColumn.HeaderText = resources.GetString("descriptionColumn.HeaderText");
            this.descriptionColumn.Name = "descriptionColumn";
            this.manufacturerColumn.FillWeight = 110F;
            this.manufacturerColumn.HeaderText = resources.GetString("manufacturerColumn.HeaderText");
            this.manufacturerColumn.Name = "manufacturerColumn";
            this.supplierColumn.FillWeight = 110F;
            this.supplierColumn.HeaderText = resources.GetString("supplierColumn.HeaderText");
            this.supplierColumn.Name = "supplierColumn";
            this.materialColumn.FillWeight = 90F;
            this.materialColumn.HeaderText = resources.GetString("materialColumn.HeaderText");
            this.materialColumn.Name = "materialColumn";
            this.remarksColumn.FillWeight = 130F;
            this.remarksColumn.HeaderText = resources.GetString("remarksColumn.HeaderText");
            this.remarksColumn.Name = "remarksColumn";
            this.quantityColumn.FillWeight = 55F;
            this.quantityColumn.HeaderText = resources.GetString("quantityColumn.HeaderText");
            this.quantityColumn.Name = "quantityColumn";

            this.editButtonsFlowLayoutPanel.Controls.Add(this.reaggregateButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.addButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.deleteButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.moveUpButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.moveDownButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.exportCsvButton);
            this.editButtonsFlowLayoutPanel.Controls.Add(this.exportHiddenColumnsCheckBox);
            this.editButtonsFlowLayoutPanel.Dock = DockStyle.Bottom;
            this.editButtonsFlowLayoutPanel.Location = new System.Drawing.Point(10, 505);
            this.editButtonsFlowLayoutPanel.Name = "editButtonsFlowLayoutPanel";
            this.editButtonsFlowLayoutPanel.Padding = new Padding(0, 5, 0, 0);
            this.editButtonsFlowLayoutPanel.Size = new System.Drawing.Size(864, 42);
            this.editButtonsFlowLayoutPanel.TabIndex = 2;
            this.reaggregateButton.Location = new System.Drawing.Point(3, 8);
            this.reaggregateButton.Name = "reaggregateButton";
            this.reaggregateButton.Size = new System.Drawing.Size(150, 28);
            this.reaggregateButton.TabIndex = 0;
            this.reaggregateButton.Text = resources.GetString("reaggregateButton.Text");
            this.reaggregateButton.UseVisualStyleBackColor = true;
            this.reaggregateButton.Click += new System.EventHandler(this.reaggregateButton_Click);
            this.addButton.Location = new System.Drawing.Point(159, 8);
            this.addButton.Name = "addButton";
            this.addButton.Size = new System.Drawing.Size(80, 28);
            this.addButton.TabIndex = 1;
            this.addButton.Text = resources.GetString("addButton.Text");
            this.addButton.UseVisualStyleBackColor = true;
            this.addButton.Click += new System.EventHandler(this.addButton_Click);
            this.deleteButton.Location = new System.Drawing.Point(245, 8);
            this.deleteButton.Name = "deleteButton";
            this.deleteButton.Size = new System.Drawing.Size(80, 28);
            this.deleteButton.TabIndex = 2;
            this.deleteButton.Text = resources.GetString("deleteButton.Text");
            this.deleteButton.UseVisualStyleBackColor = true;
            this.deleteButton.Click += new System.EventHandler(this.deleteButton_Click);
            this.moveUpButton.Location = new System.Drawing.Point(331, 8);
            this.moveUpButton.Name = "moveUpButton";
            this.moveUpButton.Size = new System.Drawing.Size(80, 28);
            this.moveUpButton.TabIndex = 3;
            this.moveUpButton.Text = resources.GetString("moveUpButton.Text");
            this.moveUpButton.UseVisualStyleBackColor = true;
            this.moveUpButton.Click += new System.EventHandler(this.moveUpButton_Click);
            this.moveDownButton.Location = new System.Drawing.Point(417, 8);
            this.moveDownButton.Name = "moveDownButton";
            this.moveDownButton.Size = new System.Drawing.Size(80, 28);
            this.moveDownButton.TabIndex = 4;
            this.moveDownButton.Text = resources.GetString("moveDownButton.Text");
            this.moveDownButton.UseVisualStyleBackColor = true;
            this.moveDownButton.Click += new System.EventHandler(this.moveDownButton_Click);

            this.exportCsvButton.Location = new System.Drawing.Point(503, 8);
            this.exportCsvButton.Name = "exportCsvButton";
            this.exportCsvButton.Size = new System.Drawing.Size(110, 28);
            this.exportCsvButton.TabIndex = 5;
            this.exportCsvButton.Text = resources.GetString("exportCsvButton.Text");
            this.exportCsvButton.UseVisualStyleBackColor = true;
            this.exportCsvButton.Click += new System.EventHandler(this.exportCsvButton_Click);

            this.exportHiddenColumnsCheckBox.Anchor = AnchorStyles.Left;
            this.exportHiddenColumnsCheckBox.AutoSize = true;
            this.exportHiddenColumnsCheckBox.Location = new System.Drawing.Point(619, 12);
            this.exportHiddenColumnsCheckBox.Name = "exportHiddenColumnsCheckBox";
            this.exportHiddenColumnsCheckBox.Size = new System.Drawing.Size(148, 19);
            this.exportHiddenColumnsCheckBox.TabIndex = 6;
            this.exportHiddenColumnsCheckBox.Text = resources.GetString("exportHiddenColumnsCheckBox.Text");
            this.exportHiddenColumnsCheckBox.UseVisualStyleBackColor = true;

            this.dialogButtonsFlowLayoutPanel.Controls.Add(this.cancelButton);
            this.dialogButtonsFlowLayoutPanel.Controls.Add(this.okButton);
            this.dialogButtonsFlowLayoutPanel.Dock = DockStyle.Bottom;
            this.dialogButtonsFlowLayoutPanel.FlowDirection = FlowDirection.RightToLeft;
            this.dialogButtonsFlowLayoutPanel.Location = new System.Drawing.Point(10, 547);
            this.dialogButtonsFlowLayoutPanel.Name = "dialogButtonsFlowLayoutPanel";
            this.dialogButtonsFlowLayoutPanel.Padding = new Padding(0, 5, 0, 0);
            this.dialogButtonsFlowLayoutPanel.Size = new System.Drawing.Size(864, 43);
            this.dialogButtonsFlowLayoutPanel.TabIndex = 3;
            this.cancelButton.DialogResult = DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(776, 8);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(85, 28);
            this.cancelButton.TabIndex = 1;
            this.cancelButton.Text = resources.GetString("cancelButton.Text");
            this.cancelButton.UseVisualStyleBackColor = true;
            this.okButton.Location = new System.Drawing.Point(685, 8);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(85, 28);
            this.okButton.TabIndex = 0;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.okButton_Click);

            this.AcceptButton = this.okButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(884, 600);
            this.Controls.Add(this.partsDataGridView);
            this.Controls.Add(this.editButtonsFlowLayoutPanel);
            this.Controls.Add(this.dialogButtonsFlowLayoutPanel);
            this.Controls.Add(this.settingsGroupBox);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(720, 480);
            this.Name = "PartsListDialog";
            this.Padding = new Padding(10);
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = resources.GetString("$this.Text");
            this.settingsGroupBox.ResumeLayout(false);
            this.settingsTableLayoutPanel.ResumeLayout(false);
            this.settingsTableLayoutPanel.PerformLayout();
            ((ISupportInitialize)(this.textHeightNumericUpDown)).EndInit();
            ((ISupportInitialize)(this.rowHeightNumericUpDown)).EndInit();
            ((ISupportInitialize)(this.partsDataGridView)).EndInit();
            this.editButtonsFlowLayoutPanel.ResumeLayout(false);
            this.editButtonsFlowLayoutPanel.PerformLayout();
            this.dialogButtonsFlowLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
