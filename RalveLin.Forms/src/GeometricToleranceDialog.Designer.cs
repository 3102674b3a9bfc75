namespace RalveLin.Forms
{
    partial class GeometricToleranceDialog
    {
        /// <summary>
        /// 必要なデザイナー変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージド リソースを破棄する場合は true、破棄しない場合は false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows フォーム デザイナーで生成されたコード

        /// <summary>
        /// デザイナー サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディターで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GeometricToleranceDialog));
            characteristicLabel = new System.Windows.Forms.Label();
            characteristicComboBox = new System.Windows.Forms.ComboBox();
            firstRowGroupBox = new System.Windows.Forms.GroupBox();
            firstRowTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            tolerance1Label = new System.Windows.Forms.Label();
            tolerance1TextBox = new System.Windows.Forms.TextBox();
            tolerancePrefix1ComboBox = new System.Windows.Forms.ComboBox();
            toleranceModifier1ComboBox = new System.Windows.Forms.ComboBox();
            datum11TextBox = new System.Windows.Forms.TextBox();
            datumModifier11ComboBox = new System.Windows.Forms.ComboBox();
            datum12TextBox = new System.Windows.Forms.TextBox();
            datumModifier12ComboBox = new System.Windows.Forms.ComboBox();
            datum13TextBox = new System.Windows.Forms.TextBox();
            datumModifier13ComboBox = new System.Windows.Forms.ComboBox();
            secondRowCheckBox = new System.Windows.Forms.CheckBox();
            secondRowGroupBox = new System.Windows.Forms.GroupBox();
            secondRowTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            tolerance2Label = new System.Windows.Forms.Label();
            tolerance2TextBox = new System.Windows.Forms.TextBox();
            tolerancePrefix2ComboBox = new System.Windows.Forms.ComboBox();
            toleranceModifier2ComboBox = new System.Windows.Forms.ComboBox();
            datum21TextBox = new System.Windows.Forms.TextBox();
            datumModifier21ComboBox = new System.Windows.Forms.ComboBox();
            datum22TextBox = new System.Windows.Forms.TextBox();
            datumModifier22ComboBox = new System.Windows.Forms.ComboBox();
            datum23TextBox = new System.Windows.Forms.TextBox();
            datumModifier23ComboBox = new System.Windows.Forms.ComboBox();
            buttonFlowLayoutPanel = new System.Windows.Forms.FlowLayoutPanel();
            cancelButton = new System.Windows.Forms.Button();
            okButton = new System.Windows.Forms.Button();
            helpLabel = new System.Windows.Forms.Label();
            firstRowGroupBox.SuspendLayout();
            firstRowTableLayoutPanel.SuspendLayout();
            secondRowGroupBox.SuspendLayout();
            secondRowTableLayoutPanel.SuspendLayout();
            buttonFlowLayoutPanel.SuspendLayout();
            SuspendLayout();
            // 
            // characteristicLabel
            // 
            characteristicLabel.AutoSize = true;
            characteristicLabel.Location = new System.Drawing.Point(12, 18);
            characteristicLabel.Name = "characteristicLabel";
            characteristicLabel.Size = new System.Drawing.Size(55, 15);
            characteristicLabel.TabIndex = 0;
            characteristicLabel.Text = resources.GetString("characteristicLabel.Text");
            // 
            // characteristicComboBox
            // 
            characteristicComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            characteristicComboBox.FormattingEnabled = true;
            characteristicComboBox.Location = new System.Drawing.Point(82, 14);
            characteristicComboBox.Name = "characteristicComboBox";
            characteristicComboBox.Size = new System.Drawing.Size(192, 23);
            characteristicComboBox.TabIndex = 1;
            // 
            // firstRowGroupBox
            // 
            firstRowGroupBox.Controls.Add(firstRowTableLayoutPanel);
            firstRowGroupBox.Location = new System.Drawing.Point(12, 55);
            firstRowGroupBox.Name = "firstRowGroupBox";
            firstRowGroupBox.Size = new System.Drawing.Size(822, 100);
            firstRowGroupBox.TabIndex = 3;
            firstRowGroupBox.TabStop = false;
            firstRowGroupBox.Text = resources.GetString("firstRowGroupBox.Text");
            // 
            // firstRowTableLayoutPanel
            // 
            firstRowTableLayoutPanel.ColumnCount = 10;
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 55F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 88F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 78F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 119F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 105F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 105F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            firstRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            firstRowTableLayoutPanel.Controls.Add(tolerance1Label, 0, 0);
            firstRowTableLayoutPanel.Controls.Add(toleranceModifier1ComboBox, 3, 0);
            firstRowTableLayoutPanel.Controls.Add(datum11TextBox, 4, 0);
            firstRowTableLayoutPanel.Controls.Add(datumModifier11ComboBox, 5, 0);
            firstRowTableLayoutPanel.Controls.Add(datum12TextBox, 6, 0);
            firstRowTableLayoutPanel.Controls.Add(datumModifier12ComboBox, 7, 0);
            firstRowTableLayoutPanel.Controls.Add(datum13TextBox, 8, 0);
            firstRowTableLayoutPanel.Controls.Add(datumModifier13ComboBox, 9, 0);
            firstRowTableLayoutPanel.Controls.Add(tolerancePrefix1ComboBox, 1, 0);
            firstRowTableLayoutPanel.Controls.Add(tolerance1TextBox, 2, 0);
            firstRowTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            firstRowTableLayoutPanel.Location = new System.Drawing.Point(3, 19);
            firstRowTableLayoutPanel.Name = "firstRowTableLayoutPanel";
            firstRowTableLayoutPanel.Padding = new System.Windows.Forms.Padding(6, 15, 6, 6);
            firstRowTableLayoutPanel.RowCount = 1;
            firstRowTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            firstRowTableLayoutPanel.Size = new System.Drawing.Size(816, 78);
            firstRowTableLayoutPanel.TabIndex = 0;
            // 
            // tolerance1Label
            // 
            tolerance1Label.Anchor = System.Windows.Forms.AnchorStyles.Left;
            tolerance1Label.AutoSize = true;
            tolerance1Label.Location = new System.Drawing.Point(9, 36);
            tolerance1Label.Name = "tolerance1Label";
            tolerance1Label.Size = new System.Drawing.Size(43, 15);
            tolerance1Label.TabIndex = 0;
            tolerance1Label.Text = resources.GetString("tolerance1Label.Text");
            // 
            // tolerance1TextBox
            // 
            tolerance1TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tolerance1TextBox.Location = new System.Drawing.Point(152, 32);
            tolerance1TextBox.Name = "tolerance1TextBox";
            tolerance1TextBox.Size = new System.Drawing.Size(72, 23);
            tolerance1TextBox.TabIndex = 1;
            // 
            // tolerancePrefix1ComboBox
            // 
            tolerancePrefix1ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tolerancePrefix1ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            tolerancePrefix1ComboBox.FormattingEnabled = true;
            tolerancePrefix1ComboBox.Location = new System.Drawing.Point(64, 32);
            tolerancePrefix1ComboBox.Name = "tolerancePrefix1ComboBox";
            tolerancePrefix1ComboBox.Size = new System.Drawing.Size(82, 23);
            tolerancePrefix1ComboBox.TabIndex = 2;
            // 
            // toleranceModifier1ComboBox
            // 
            toleranceModifier1ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            toleranceModifier1ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            toleranceModifier1ComboBox.Location = new System.Drawing.Point(230, 32);
            toleranceModifier1ComboBox.Name = "toleranceModifier1ComboBox";
            toleranceModifier1ComboBox.Size = new System.Drawing.Size(113, 23);
            toleranceModifier1ComboBox.TabIndex = 3;
            // 
            // datum11TextBox
            // 
            datum11TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum11TextBox.Location = new System.Drawing.Point(349, 32);
            datum11TextBox.MaxLength = 8;
            datum11TextBox.Name = "datum11TextBox";
            datum11TextBox.PlaceholderText = resources.GetString("datum11TextBox.PlaceholderText");
            datum11TextBox.Size = new System.Drawing.Size(39, 23);
            datum11TextBox.TabIndex = 4;
            // 
            // datumModifier11ComboBox
            // 
            datumModifier11ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier11ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier11ComboBox.Location = new System.Drawing.Point(394, 32);
            datumModifier11ComboBox.Name = "datumModifier11ComboBox";
            datumModifier11ComboBox.Size = new System.Drawing.Size(99, 23);
            datumModifier11ComboBox.TabIndex = 5;
            // 
            // datum12TextBox
            // 
            datum12TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum12TextBox.Location = new System.Drawing.Point(499, 32);
            datum12TextBox.MaxLength = 8;
            datum12TextBox.Name = "datum12TextBox";
            datum12TextBox.PlaceholderText = resources.GetString("datum12TextBox.PlaceholderText");
            datum12TextBox.Size = new System.Drawing.Size(39, 23);
            datum12TextBox.TabIndex = 6;
            // 
            // datumModifier12ComboBox
            // 
            datumModifier12ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier12ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier12ComboBox.Location = new System.Drawing.Point(544, 32);
            datumModifier12ComboBox.Name = "datumModifier12ComboBox";
            datumModifier12ComboBox.Size = new System.Drawing.Size(99, 23);
            datumModifier12ComboBox.TabIndex = 7;
            // 
            // datum13TextBox
            // 
            datum13TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum13TextBox.Location = new System.Drawing.Point(649, 32);
            datum13TextBox.MaxLength = 8;
            datum13TextBox.Name = "datum13TextBox";
            datum13TextBox.PlaceholderText = resources.GetString("datum13TextBox.PlaceholderText");
            datum13TextBox.Size = new System.Drawing.Size(39, 23);
            datum13TextBox.TabIndex = 8;
            // 
            // datumModifier13ComboBox
            // 
            datumModifier13ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier13ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier13ComboBox.Location = new System.Drawing.Point(694, 32);
            datumModifier13ComboBox.Name = "datumModifier13ComboBox";
            datumModifier13ComboBox.Size = new System.Drawing.Size(113, 23);
            datumModifier13ComboBox.TabIndex = 9;
            // 
            // secondRowCheckBox
            // 
            secondRowCheckBox.AutoSize = true;
            secondRowCheckBox.Location = new System.Drawing.Point(15, 170);
            secondRowCheckBox.Name = "secondRowCheckBox";
            secondRowCheckBox.Size = new System.Drawing.Size(135, 19);
            secondRowCheckBox.TabIndex = 4;
            secondRowCheckBox.Text = resources.GetString("secondRowCheckBox.Text");
            secondRowCheckBox.CheckedChanged += secondRowCheckBox_CheckedChanged;
            // 
            // secondRowGroupBox
            // 
            secondRowGroupBox.Controls.Add(secondRowTableLayoutPanel);
            secondRowGroupBox.Location = new System.Drawing.Point(12, 198);
            secondRowGroupBox.Name = "secondRowGroupBox";
            secondRowGroupBox.Size = new System.Drawing.Size(819, 100);
            secondRowGroupBox.TabIndex = 5;
            secondRowGroupBox.TabStop = false;
            secondRowGroupBox.Text = resources.GetString("secondRowGroupBox.Text");
            // 
            // secondRowTableLayoutPanel
            // 
            secondRowTableLayoutPanel.ColumnCount = 10;
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 55F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 88F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 78F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 119F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 105F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 105F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45F));
            secondRowTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            secondRowTableLayoutPanel.Controls.Add(tolerance2Label, 0, 0);
            secondRowTableLayoutPanel.Controls.Add(toleranceModifier2ComboBox, 3, 0);
            secondRowTableLayoutPanel.Controls.Add(datum21TextBox, 4, 0);
            secondRowTableLayoutPanel.Controls.Add(datumModifier21ComboBox, 5, 0);
            secondRowTableLayoutPanel.Controls.Add(datum22TextBox, 6, 0);
            secondRowTableLayoutPanel.Controls.Add(datumModifier22ComboBox, 7, 0);
            secondRowTableLayoutPanel.Controls.Add(datum23TextBox, 8, 0);
            secondRowTableLayoutPanel.Controls.Add(datumModifier23ComboBox, 9, 0);
            secondRowTableLayoutPanel.Controls.Add(tolerancePrefix2ComboBox, 1, 0);
            secondRowTableLayoutPanel.Controls.Add(tolerance2TextBox, 2, 0);
            secondRowTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            secondRowTableLayoutPanel.Location = new System.Drawing.Point(3, 19);
            secondRowTableLayoutPanel.Name = "secondRowTableLayoutPanel";
            secondRowTableLayoutPanel.Padding = new System.Windows.Forms.Padding(6, 15, 6, 6);
            secondRowTableLayoutPanel.RowCount = 1;
            secondRowTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            secondRowTableLayoutPanel.Size = new System.Drawing.Size(813, 78);
            secondRowTableLayoutPanel.TabIndex = 0;
            // 
            // tolerance2Label
            // 
            tolerance2Label.Anchor = System.Windows.Forms.AnchorStyles.Left;
            tolerance2Label.AutoSize = true;
            tolerance2Label.Location = new System.Drawing.Point(9, 36);
            tolerance2Label.Name = "tolerance2Label";
            tolerance2Label.Size = new System.Drawing.Size(43, 15);
            tolerance2Label.TabIndex = 0;
            tolerance2Label.Text = resources.GetString("tolerance2Label.Text");
            // 
            // tolerance2TextBox
            // 
            tolerance2TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tolerance2TextBox.Location = new System.Drawing.Point(152, 32);
            tolerance2TextBox.Name = "tolerance2TextBox";
            tolerance2TextBox.Size = new System.Drawing.Size(72, 23);
            tolerance2TextBox.TabIndex = 1;
            // 
            // tolerancePrefix2ComboBox
            // 
            tolerancePrefix2ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tolerancePrefix2ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            tolerancePrefix2ComboBox.FormattingEnabled = true;
            tolerancePrefix2ComboBox.Location = new System.Drawing.Point(64, 32);
            tolerancePrefix2ComboBox.Name = "tolerancePrefix2ComboBox";
            tolerancePrefix2ComboBox.Size = new System.Drawing.Size(82, 23);
            tolerancePrefix2ComboBox.TabIndex = 2;
            // 
            // toleranceModifier2ComboBox
            // 
            toleranceModifier2ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            toleranceModifier2ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            toleranceModifier2ComboBox.Location = new System.Drawing.Point(230, 32);
            toleranceModifier2ComboBox.Name = "toleranceModifier2ComboBox";
            toleranceModifier2ComboBox.Size = new System.Drawing.Size(113, 23);
            toleranceModifier2ComboBox.TabIndex = 3;
            // 
            // datum21TextBox
            // 
            datum21TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum21TextBox.Location = new System.Drawing.Point(349, 32);
            datum21TextBox.MaxLength = 8;
            datum21TextBox.Name = "datum21TextBox";
            datum21TextBox.PlaceholderText = resources.GetString("datum21TextBox.PlaceholderText");
            datum21TextBox.Size = new System.Drawing.Size(39, 23);
            datum21TextBox.TabIndex = 4;
            // 
            // datumModifier21ComboBox
            // 
            datumModifier21ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier21ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier21ComboBox.Location = new System.Drawing.Point(394, 32);
            datumModifier21ComboBox.Name = "datumModifier21ComboBox";
            datumModifier21ComboBox.Size = new System.Drawing.Size(99, 23);
            datumModifier21ComboBox.TabIndex = 5;
            // 
            // datum22TextBox
            // 
            datum22TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum22TextBox.Location = new System.Drawing.Point(499, 32);
            datum22TextBox.MaxLength = 8;
            datum22TextBox.Name = "datum22TextBox";
            datum22TextBox.PlaceholderText = resources.GetString("datum22TextBox.PlaceholderText");
            datum22TextBox.Size = new System.Drawing.Size(39, 23);
            datum22TextBox.TabIndex = 6;
            // 
            // datumModifier22ComboBox
            // 
            datumModifier22ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier22ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier22ComboBox.Location = new System.Drawing.Point(544, 32);
            datumModifier22ComboBox.Name = "datumModifier22ComboBox";
            datumModifier22ComboBox.Size = new System.Drawing.Size(99, 23);
            datumModifier22ComboBox.TabIndex = 7;
            // 
            // datum23TextBox
            // 
            datum23TextBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datum23TextBox.Location = new System.Drawing.Point(649, 32);
            datum23TextBox.MaxLength = 8;
            datum23TextBox.Name = "datum23TextBox";
            datum23TextBox.PlaceholderText = resources.GetString("datum23TextBox.PlaceholderText");
            datum23TextBox.Size = new System.Drawing.Size(39, 23);
            datum23TextBox.TabIndex = 8;
            // 
            // datumModifier23ComboBox
            // 
            datumModifier23ComboBox.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            datumModifier23ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            datumModifier23ComboBox.Location = new System.Drawing.Point(694, 32);
            datumModifier23ComboBox.Name = "datumModifier23ComboBox";
            datumModifier23ComboBox.Size = new System.Drawing.Size(110, 23);
            datumModifier23ComboBox.TabIndex = 9;
            // 
            // buttonFlowLayoutPanel
            // 
            buttonFlowLayoutPanel.Controls.Add(cancelButton);
            buttonFlowLayoutPanel.Controls.Add(okButton);
            buttonFlowLayoutPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            buttonFlowLayoutPanel.Location = new System.Drawing.Point(628, 328);
            buttonFlowLayoutPanel.Name = "buttonFlowLayoutPanel";
            buttonFlowLayoutPanel.Size = new System.Drawing.Size(200, 40);
            buttonFlowLayoutPanel.TabIndex = 7;
            // 
            // cancelButton
            // 
            cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            cancelButton.Location = new System.Drawing.Point(112, 3);
            cancelButton.Name = "cancelButton";
            cancelButton.Size = new System.Drawing.Size(85, 30);
            cancelButton.TabIndex = 1;
            cancelButton.Text = resources.GetString("cancelButton.Text");
            cancelButton.UseVisualStyleBackColor = true;
            // 
            // okButton
            // 
            okButton.Location = new System.Drawing.Point(21, 3);
            okButton.Name = "okButton";
            okButton.Size = new System.Drawing.Size(85, 30);
            okButton.TabIndex = 0;
            okButton.Text = "OK";
            okButton.UseVisualStyleBackColor = true;
            okButton.Click += okButton_Click;
            // 
            // helpLabel
            // 
            helpLabel.AutoSize = true;
            helpLabel.ForeColor = System.Drawing.SystemColors.GrayText;
            helpLabel.Location = new System.Drawing.Point(15, 311);
            helpLabel.Name = "helpLabel";
            helpLabel.Size = new System.Drawing.Size(363, 15);
            helpLabel.TabIndex = 6;
            helpLabel.Text = resources.GetString("helpLabel.Text");
            // 
            // GeometricToleranceDialog
            // 
            AcceptButton = okButton;
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = cancelButton;
            ClientSize = new System.Drawing.Size(846, 376);
            Controls.Add(helpLabel);
            Controls.Add(buttonFlowLayoutPanel);
            Controls.Add(secondRowGroupBox);
            Controls.Add(secondRowCheckBox);
            Controls.Add(firstRowGroupBox);
            Controls.Add(characteristicComboBox);
            Controls.Add(characteristicLabel);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "GeometricToleranceDialog";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = resources.GetString("$this.Text");
            firstRowGroupBox.ResumeLayout(false);
            firstRowTableLayoutPanel.ResumeLayout(false);
            firstRowTableLayoutPanel.PerformLayout();
            secondRowGroupBox.ResumeLayout(false);
            secondRowTableLayoutPanel.ResumeLayout(false);
            secondRowTableLayoutPanel.PerformLayout();
            buttonFlowLayoutPanel.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label characteristicLabel;
        private System.Windows.Forms.ComboBox characteristicComboBox;
        private System.Windows.Forms.GroupBox firstRowGroupBox;
        private System.Windows.Forms.TableLayoutPanel firstRowTableLayoutPanel;
        private System.Windows.Forms.Label tolerance1Label;
        private System.Windows.Forms.TextBox tolerance1TextBox;
        private System.Windows.Forms.ComboBox tolerancePrefix1ComboBox;
        private System.Windows.Forms.ComboBox toleranceModifier1ComboBox;
        private System.Windows.Forms.TextBox datum11TextBox;
        private System.Windows.Forms.ComboBox datumModifier11ComboBox;
        private System.Windows.Forms.TextBox datum12TextBox;
        private System.Windows.Forms.ComboBox datumModifier12ComboBox;
        private System.Windows.Forms.TextBox datum13TextBox;
        private System.Windows.Forms.ComboBox datumModifier13ComboBox;
        private System.Windows.Forms.CheckBox secondRowCheckBox;
        private System.Windows.Forms.GroupBox secondRowGroupBox;
        private System.Windows.Forms.TableLayoutPanel secondRowTableLayoutPanel;
        private System.Windows.Forms.Label tolerance2Label;
        private System.Windows.Forms.TextBox tolerance2TextBox;
        private System.Windows.Forms.ComboBox tolerancePrefix2ComboBox;
        private System.Windows.Forms.ComboBox toleranceModifier2ComboBox;
        private System.Windows.Forms.TextBox datum21TextBox;
        private System.Windows.Forms.ComboBox datumModifier21ComboBox;
        private System.Windows.Forms.TextBox datum22TextBox;
        private System.Windows.Forms.ComboBox datumModifier22ComboBox;
        private System.Windows.Forms.TextBox datum23TextBox;
        private System.Windows.Forms.ComboBox datumModifier23ComboBox;
        private System.Windows.Forms.FlowLayoutPanel buttonFlowLayoutPanel;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Label helpLabel;
    }
}
