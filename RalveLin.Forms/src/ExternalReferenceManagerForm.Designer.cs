using System;
using System.Drawing;
using System.Windows.Forms;

namespace RalveLin.Forms
{
    partial class ExternalReferenceManagerForm
    {
        #region Windows Form デザイナーで生成されたコード

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExternalReferenceManagerForm));
            this.externalReferencesGridView = new DataGridView();
            this.nameColumn = new DataGridViewTextBoxColumn();
            this.statusColumn = new DataGridViewTextBoxColumn();
            this.typeColumn = new DataGridViewTextBoxColumn();
            this.instancesColumn = new DataGridViewTextBoxColumn();
            this.pathColumn = new DataGridViewTextBoxColumn();
            this.commandFlowLayoutPanel = new FlowLayoutPanel();
            this.attachButton = new Button();
            this.attachmentTypeComboBox = new ComboBox();
            this.reloadButton = new Button();
            this.loadToggleButton = new Button();
            this.repathButton = new Button();
            this.detachButton = new Button();
            this.detailsTextBox = new TextBox();
            this.closeButton = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.externalReferencesGridView)).BeginInit();
            this.commandFlowLayoutPanel.SuspendLayout();
            this.SuspendLayout();

            this.externalReferencesGridView.AllowUserToAddRows = false;
            this.externalReferencesGridView.AllowUserToDeleteRows = false;
            this.externalReferencesGridView.AllowUserToResizeRows = false;
            this.externalReferencesGridView.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.externalReferencesGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.externalReferencesGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.externalReferencesGridView.Columns.AddRange(new DataGridViewColumn[] { this.nameColumn, this.statusColumn, this.typeColumn, this.instancesColumn, this.pathColumn });
            this.externalReferencesGridView.Location = new Point(12, 12);
            this.externalReferencesGridView.MultiSelect = false;
            this.externalReferencesGridView.Name = "externalReferencesGridView";
            this.externalReferencesGridView.ReadOnly = true;
            this.externalReferencesGridView.RowHeadersVisible = false;
            this.externalReferencesGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.externalReferencesGridView.Size = new Size(920, 420);
            this.externalReferencesGridView.TabIndex = 0;
            this.externalReferencesGridView.SelectionChanged += new EventHandler(this.externalReferencesGridView_SelectionChanged);

            this.nameColumn.FillWeight = 95F;
            this.nameColumn.HeaderText = resources.GetString("nameColumn.HeaderText");
            this.nameColumn.Name = "nameColumn";
            this.nameColumn.ReadOnly = true;
            this.statusColumn.FillWeight = 70F;
            this.statusColumn.HeaderText = resources.GetString("statusColumn.HeaderText");
            this.statusColumn.Name = "statusColumn";
            this.statusColumn.ReadOnly = true;
            this.typeColumn.FillWeight = 70F;
            this.typeColumn.HeaderText = resources.GetString("typeColumn.HeaderText");
            this.typeColumn.Name = "typeColumn";
            this.typeColumn.ReadOnly = true;
            this.instancesColumn.FillWeight = 48F;
            this.instancesColumn.HeaderText = resources.GetString("instancesColumn.HeaderText");
            this.instancesColumn.Name = "instancesColumn";
            this.instancesColumn.ReadOnly = true;
            this.pathColumn.FillWeight = 230F;
            this.pathColumn.HeaderText = resources.GetString("pathColumn.HeaderText");
            this.pathColumn.Name = "pathColumn";
            this.pathColumn.ReadOnly = true;

            this.commandFlowLayoutPanel.Anchor = AnchorStyles.Left | AnchorStyles.Bottom | AnchorStyles.Right;
            this.commandFlowLayoutPanel.Controls.Add(this.attachButton);
            this.commandFlowLayoutPanel.Controls.Add(this.attachmentTypeComboBox);
            this.commandFlowLayoutPanel.Controls.Add(this.reloadButton);
            this.commandFlowLayoutPanel.Controls.Add(this.loadToggleButton);
            this.commandFlowLayoutPanel.Controls.Add(this.repathButton);
            this.commandFlowLayoutPanel.Controls.Add(this.detachButton);
            this.commandFlowLayoutPanel.Location = new Point(12, 442);
            this.commandFlowLayoutPanel.Name = "commandFlowLayoutPanel";
            this.commandFlowLayoutPanel.Size = new Size(920, 36);
            this.commandFlowLayoutPanel.TabIndex = 1;
            this.commandFlowLayoutPanel.WrapContents = false;

            this.attachButton.AutoSize = true;
            this.attachButton.Location = new Point(3, 3);
            this.attachButton.Name = "attachButton";
            this.attachButton.Size = new Size(88, 27);
            this.attachButton.TabIndex = 0;
            this.attachButton.Text = resources.GetString("attachButton.Text");
            this.attachButton.UseVisualStyleBackColor = true;
            this.attachButton.Click += new EventHandler(this.attachButton_Click);

            this.attachmentTypeComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            this.attachmentTypeComboBox.FormattingEnabled = true;
            this.attachmentTypeComboBox.Items.AddRange(new object[] { "アタッチ", "オーバーレイ" });
            this.attachmentTypeComboBox.Location = new Point(97, 3);
            this.attachmentTypeComboBox.Name = "attachmentTypeComboBox";
            this.attachmentTypeComboBox.Size = new Size(112, 23);
            this.attachmentTypeComboBox.TabIndex = 1;

            this.reloadButton.AutoSize = true;
            this.reloadButton.Location = new Point(215, 3);
            this.reloadButton.Name = "reloadButton";
            this.reloadButton.Size = new Size(80, 27);
            this.reloadButton.TabIndex = 2;
            this.reloadButton.Text = resources.GetString("reloadButton.Text");
            this.reloadButton.UseVisualStyleBackColor = true;
            this.reloadButton.Click += new EventHandler(this.reloadButton_Click);

            this.loadToggleButton.AutoSize = true;
            this.loadToggleButton.Location = new Point(301, 3);
            this.loadToggleButton.Name = "loadToggleButton";
            this.loadToggleButton.Size = new Size(88, 27);
            this.loadToggleButton.TabIndex = 3;
            this.loadToggleButton.Text = resources.GetString("loadToggleButton.Text");
            this.loadToggleButton.UseVisualStyleBackColor = true;
            this.loadToggleButton.Click += new EventHandler(this.loadToggleButton_Click);

            this.repathButton.AutoSize = true;
            this.repathButton.Location = new Point(395, 3);
            this.repathButton.Name = "repathButton";
            this.repathButton.Size = new Size(88, 27);
            this.repathButton.TabIndex = 4;
            this.repathButton.Text = resources.GetString("repathButton.Text");
            this.repathButton.UseVisualStyleBackColor = true;
            this.repathButton.Click += new EventHandler(this.repathButton_Click);
            this.detachButton.AutoSize = true;
            this.detachButton.Location = new Point(489, 3);
            this.detachButton.Name = "detachButton";
            this.detachButton.Size = new Size(80, 27);
            this.detachButton.TabIndex = 5;
            this.detachButton.Text = resources.GetString("detachButton.Text");
            this.detachButton.UseVisualStyleBackColor = true;
            this.detachButton.Click += new EventHandler(this.detachButton_Click);

            this.detailsTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Bottom | AnchorStyles.Right;
            this.detailsTextBox.Location = new Point(12, 484);
            this.detailsTextBox.Name = "detailsTextBox";
            this.detailsTextBox.ReadOnly = true;
            this.detailsTextBox.Size = new Size(820, 23);
            this.detailsTextBox.TabIndex = 2;

            this.closeButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.closeButton.DialogResult = DialogResult.Cancel;
            this.closeButton.Location = new Point(842, 483);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new Size(90, 27);
            this.closeButton.TabIndex = 3;
            this.closeButton.Text = resources.GetString("closeButton.Text");
            this.closeButton.UseVisualStyleBackColor = true;

            this.AcceptButton = this.attachButton;
            this.AutoScaleDimensions = new SizeF(7F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.closeButton;
            this.ClientSize = new Size(944, 522);
            this.Controls.Add(this.closeButton);
            this.Controls.Add(this.detailsTextBox);
            this.Controls.Add(this.commandFlowLayoutPanel);
            this.Controls.Add(this.externalReferencesGridView);
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.MinimumSize = new Size(760, 440);
            this.Name = "ExternalReferenceManagerForm";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = resources.GetString("$this.Text");
            ((System.ComponentModel.ISupportInitialize)(this.externalReferencesGridView)).EndInit();
            this.commandFlowLayoutPanel.ResumeLayout(false);
            this.commandFlowLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.ComponentModel.IContainer components;
        private DataGridView externalReferencesGridView;
        private DataGridViewTextBoxColumn nameColumn;
        private DataGridViewTextBoxColumn statusColumn;
        private DataGridViewTextBoxColumn typeColumn;
        private DataGridViewTextBoxColumn instancesColumn;
        private DataGridViewTextBoxColumn pathColumn;
        private FlowLayoutPanel commandFlowLayoutPanel;
        private Button attachButton;
        private ComboBox attachmentTypeComboBox;
        private Button reloadButton;
        private Button loadToggleButton;
        private Button repathButton;
        private Button detachButton;
        private TextBox detailsTextBox;
        private Button closeButton;

        #endregion
    }
}
