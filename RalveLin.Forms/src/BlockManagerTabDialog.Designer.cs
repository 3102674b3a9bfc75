using System.Windows.Forms;

namespace RalveLin.Forms
{
	partial class BlockManagerTabDialog
	{
		private System.ComponentModel.IContainer components = null;
		private TableLayoutPanel fieldsTableLayoutPanel;
		private Label tabNameLabel;
		private TextBox tabNameTextBox;
		private Label rootPathLabel;
		private TextBox rootPathTextBox;
		private Button browseButton;
		private FlowLayoutPanel buttonsFlowLayoutPanel;
		private Button cancelButton;
		private Button okButton;

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null) components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BlockManagerTabDialog));
			fieldsTableLayoutPanel = new TableLayoutPanel();
			tabNameLabel = new Label();
			tabNameTextBox = new TextBox();
			rootPathLabel = new Label();
			rootPathTextBox = new TextBox();
			browseButton = new Button();
			buttonsFlowLayoutPanel = new FlowLayoutPanel();
			cancelButton = new Button();
			okButton = new Button();
			fieldsTableLayoutPanel.SuspendLayout();
			buttonsFlowLayoutPanel.SuspendLayout();
			SuspendLayout();
			// 
			// fieldsTableLayoutPanel
			// 
			fieldsTableLayoutPanel.ColumnCount = 3;
			fieldsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 126F));
			fieldsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			fieldsTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 76F));
			fieldsTableLayoutPanel.Controls.Add(tabNameLabel, 0, 0);
			fieldsTableLayoutPanel.Controls.Add(tabNameTextBox, 1, 0);
			fieldsTableLayoutPanel.SetColumnSpan(tabNameTextBox, 2);
			fieldsTableLayoutPanel.Controls.Add(rootPathLabel, 0, 1);
			fieldsTableLayoutPanel.Controls.Add(rootPathTextBox, 1, 1);
			fieldsTableLayoutPanel.Controls.Add(browseButton, 2, 1);
			fieldsTableLayoutPanel.Dock = DockStyle.Top;
			fieldsTableLayoutPanel.Location = new System.Drawing.Point(14, 14);
			fieldsTableLayoutPanel.Name = "fieldsTableLayoutPanel";
			fieldsTableLayoutPanel.RowCount = 2;
			fieldsTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
			fieldsTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 42F));
			fieldsTableLayoutPanel.Size = new System.Drawing.Size(512, 84);
			fieldsTableLayoutPanel.TabIndex = 0;
			// 
			// tabNameLabel
			// 
			tabNameLabel.Dock = DockStyle.Fill;
			tabNameLabel.Text = resources.GetString("tabNameLabel.Text");
			tabNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// tabNameTextBox
			// 
			tabNameTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
			tabNameTextBox.Name = "tabNameTextBox";
			tabNameTextBox.Size = new System.Drawing.Size(380, 27);
			tabNameTextBox.TabIndex = 0;
			// 
			// rootPathLabel
			// 
			rootPathLabel.Dock = DockStyle.Fill;
			rootPathLabel.Text = resources.GetString("rootPathLabel.Text");
			rootPathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// rootPathTextBox
			// 
			rootPathTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
			rootPathTextBox.Name = "rootPathTextBox";
			rootPathTextBox.Size = new System.Drawing.Size(304, 27);
			rootPathTextBox.TabIndex = 1;
			// 
			// browseButton
			// 
			browseButton.Anchor = AnchorStyles.Left | AnchorStyles.Right;
			browseButton.Name = "browseButton";
			browseButton.Size = new System.Drawing.Size(70, 30);
			browseButton.TabIndex = 2;
			browseButton.Text = resources.GetString("browseButton.Text");
			browseButton.UseVisualStyleBackColor = true;
			browseButton.Click += new System.EventHandler(browseButton_Click);
			// 
			// buttonsFlowLayoutPanel
			// 
			buttonsFlowLayoutPanel.Controls.Add(cancelButton);
			buttonsFlowLayoutPanel.Controls.Add(okButton);
			buttonsFlowLayoutPanel.Dock = DockStyle.Bottom;
			buttonsFlowLayoutPanel.FlowDirection = FlowDirection.RightToLeft;
			buttonsFlowLayoutPanel.Location = new System.Drawing.Point(14, 111);
			buttonsFlowLayoutPanel.Name = "buttonsFlowLayoutPanel";
			buttonsFlowLayoutPanel.Padding = new Padding(0, 8, 0, 0);
			buttonsFlowLayoutPanel.Size = new System.Drawing.Size(512, 48);
			buttonsFlowLayoutPanel.TabIndex = 1;
			// 
			// cancelButton
			// 
			cancelButton.DialogResult = DialogResult.Cancel;
			cancelButton.Name = "cancelButton";
			cancelButton.Size = new System.Drawing.Size(96, 32);
			cancelButton.TabIndex = 1;
			cancelButton.Text = resources.GetString("cancelButton.Text");
			cancelButton.UseVisualStyleBackColor = true;
			// 
			// okButton
			// 
			okButton.Name = "okButton";
			okButton.Size = new System.Drawing.Size(96, 32);
			okButton.TabIndex = 0;
			okButton.Text = "OK";
			okButton.UseVisualStyleBackColor = true;
			okButton.Click += new System.EventHandler(okButton_Click);
			// 
			// BlockManagerTabDialog
			// 
			AcceptButton = okButton;
			AutoScaleDimensions = new System.Drawing.SizeF(8F, 20F);
			AutoScaleMode = AutoScaleMode.Font;
			CancelButton = cancelButton;
			ClientSize = new System.Drawing.Size(540, 173);
			Controls.Add(buttonsFlowLayoutPanel);
			Controls.Add(fieldsTableLayoutPanel);
			Font = new System.Drawing.Font("Yu Gothic UI", 9F);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "BlockManagerTabDialog";
			Padding = new Padding(14);
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			Text = resources.GetString("$this.Text");
			fieldsTableLayoutPanel.ResumeLayout(false);
			fieldsTableLayoutPanel.PerformLayout();
			buttonsFlowLayoutPanel.ResumeLayout(false);
			ResumeLayout(false);
		}
	}
}
