namespace RalveLin.Forms
{
    partial class SurfaceFinishDialog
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SurfaceFinishDialog));
            previewGroupBox = new System.Windows.Forms.GroupBox();
            previewPictureBox = new System.Windows.Forms.PictureBox();
            settingsTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            standardLabel = new System.Windows.Forms.Label();
            standardComboBox = new System.Windows.Forms.ComboBox();
            symbolLabel = new System.Windows.Forms.Label();
            symbolComboBox = new System.Windows.Forms.ComboBox();
            legacyGradeLabel = new System.Windows.Forms.Label();
            legacyGradeComboBox = new System.Windows.Forms.ComboBox();
            placementLabel = new System.Windows.Forms.Label();
            placementComboBox = new System.Windows.Forms.ComboBox();
            optionsLabel = new System.Windows.Forms.Label();
            optionsFlowLayoutPanel = new System.Windows.Forms.FlowLayoutPanel();
            requirementsCheckBox = new System.Windows.Forms.CheckBox();
            allAroundCheckBox = new System.Windows.Forms.CheckBox();
            parameterALabel = new System.Windows.Forms.Label();
            parameterATextBox = new System.Windows.Forms.TextBox();
            parameterBLabel = new System.Windows.Forms.Label();
            parameterBTextBox = new System.Windows.Forms.TextBox();
            processingMethodLabel = new System.Windows.Forms.Label();
            processingMethodTextBox = new System.Windows.Forms.TextBox();
            layDirectionLabel = new System.Windows.Forms.Label();
            layDirectionComboBox = new System.Windows.Forms.ComboBox();
            machiningAllowanceLabel = new System.Windows.Forms.Label();
            machiningAllowanceTextBox = new System.Windows.Forms.TextBox();
            removalInstructionLabel = new System.Windows.Forms.Label();
            removalInstructionTextBox = new System.Windows.Forms.TextBox();
            scaleLabel = new System.Windows.Forms.Label();
            scaleNumericUpDown = new System.Windows.Forms.NumericUpDown();
            buttonFlowLayoutPanel = new System.Windows.Forms.FlowLayoutPanel();
            cancelButton = new System.Windows.Forms.Button();
            okButton = new System.Windows.Forms.Button();
            previewGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)previewPictureBox).BeginInit();
            settingsTableLayoutPanel.SuspendLayout();
            optionsFlowLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)scaleNumericUpDown).BeginInit();
            buttonFlowLayoutPanel.SuspendLayout();
            SuspendLayout();
            // 
            // previewGroupBox
            // 
            previewGroupBox.Controls.Add(previewPictureBox);
            previewGroupBox.Dock = System.Windows.Forms.DockStyle.Top;
            previewGroupBox.Location = new System.Drawing.Point(12, 12);
            previewGroupBox.Name = "previewGroupBox";
            previewGroupBox.Padding = new System.Windows.Forms.Padding(8);
            previewGroupBox.Size = new System.Drawing.Size(736, 170);
            previewGroupBox.TabIndex = 0;
            previewGroupBox.TabStop = false;
            previewGroupBox.Text = resources.GetString("previewGroupBox.Text");
            // 
            // previewPictureBox
            // 
            previewPictureBox.BackColor = System.Drawing.Color.White;
            previewPictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            previewPictureBox.Location = new System.Drawing.Point(8, 24);
            previewPictureBox.Name = "previewPictureBox";
            previewPictureBox.Size = new System.Drawing.Size(270, 138);
            previewPictureBox.TabIndex = 0;
            previewPictureBox.TabStop = false;
            previewPictureBox.Paint += previewPictureBox_Paint;
            // 
            // settingsTableLayoutPanel
            // 
            settingsTableLayoutPanel.ColumnCount = 4;
            settingsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 146F));
            settingsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            settingsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 146F));
            settingsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            settingsTableLayoutPanel.Controls.Add(standardLabel, 0, 0);
            settingsTableLayoutPanel.Controls.Add(standardComboBox, 1, 0);
            settingsTableLayoutPanel.Controls.Add(symbolLabel, 2, 0);
            settingsTableLayoutPanel.Controls.Add(symbolComboBox, 3, 0);
            settingsTableLayoutPanel.Controls.Add(legacyGradeLabel, 0, 1);
            settingsTableLayoutPanel.Controls.Add(legacyGradeComboBox, 1, 1);
            settingsTableLayoutPanel.Controls.Add(placementLabel, 2, 1);
            settingsTableLayoutPanel.Controls.Add(placementComboBox, 3, 1);
            settingsTableLayoutPanel.Controls.Add(optionsLabel, 0, 2);
            settingsTableLayoutPanel.Controls.Add(optionsFlowLayoutPanel, 1, 2);
            settingsTableLayoutPanel.Controls.Add(parameterALabel, 0, 3);
            settingsTableLayoutPanel.Controls.Add(parameterATextBox, 1, 3);
            settingsTableLayoutPanel.Controls.Add(parameterBLabel, 2, 3);
            settingsTableLayoutPanel.Controls.Add(parameterBTextBox, 3, 3);
            settingsTableLayoutPanel.Controls.Add(processingMethodLabel, 0, 4);
            settingsTableLayoutPanel.Controls.Add(processingMethodTextBox, 1, 4);
            settingsTableLayoutPanel.Controls.Add(layDirectionLabel, 2, 4);
            settingsTableLayoutPanel.Controls.Add(layDirectionComboBox, 3, 4);
            settingsTableLayoutPanel.Controls.Add(machiningAllowanceLabel, 0, 5);
            settingsTableLayoutPanel.Controls.Add(machiningAllowanceTextBox, 1, 5);
            settingsTableLayoutPanel.Controls.Add(removalInstructionLabel, 2, 5);
            settingsTableLayoutPanel.Controls.Add(removalInstructionTextBox, 3, 5);
            settingsTableLayoutPanel.Controls.Add(scaleLabel, 0, 6);
            settingsTableLayoutPanel.Controls.Add(scaleNumericUpDown, 1, 6);
            settingsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Top;
            settingsTableLayoutPanel.Location = new System.Drawing.Point(12, 182);
            settingsTableLayoutPanel.Name = "settingsTableLayoutPanel";
            settingsTableLayoutPanel.Padding = new System.Windows.Forms.Padding(0, 10, 0, 0);
            settingsTableLayoutPanel.RowCount = 7;
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            settingsTableLayoutPanel.Size = new System.Drawing.Size(736, 290);
            settingsTableLayoutPanel.TabIndex = 1;
            // 
            // standardLabel
            // 
            standardLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            standardLabel.Location = new System.Drawing.Point(3, 10);
            standardLabel.Name = "standardLabel";
            standardLabel.Size = new System.Drawing.Size(140, 40);
            standardLabel.TabIndex = 0;
            standardLabel.Text = resources.GetString("standardLabel.Text");
            standardLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // standardComboBox
            // 
            standardComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            standardComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            standardComboBox.Location = new System.Drawing.Point(149, 13);
            standardComboBox.Name = "standardComboBox";
            standardComboBox.Size = new System.Drawing.Size(216, 23);
            standardComboBox.TabIndex = 1;
            standardComboBox.SelectedIndexChanged += AnyValueChanged;
            // 
            // symbolLabel
            // 
            symbolLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            symbolLabel.Location = new System.Drawing.Point(371, 10);
            symbolLabel.Name = "symbolLabel";
            symbolLabel.Size = new System.Drawing.Size(140, 40);
            symbolLabel.TabIndex = 2;
            symbolLabel.Text = resources.GetString("symbolLabel.Text");
            symbolLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // symbolComboBox
            // 
            symbolComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            symbolComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            symbolComboBox.Location = new System.Drawing.Point(517, 13);
            symbolComboBox.Name = "symbolComboBox";
            symbolComboBox.Size = new System.Drawing.Size(216, 23);
            symbolComboBox.TabIndex = 3;
            symbolComboBox.SelectedIndexChanged += AnyValueChanged;
            // 
            // legacyGradeLabel
            // 
            legacyGradeLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            legacyGradeLabel.Location = new System.Drawing.Point(3, 50);
            legacyGradeLabel.Name = "legacyGradeLabel";
            legacyGradeLabel.Size = new System.Drawing.Size(140, 40);
            legacyGradeLabel.TabIndex = 4;
            legacyGradeLabel.Text = resources.GetString("legacyGradeLabel.Text");
            legacyGradeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // legacyGradeComboBox
            // 
            legacyGradeComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            legacyGradeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            legacyGradeComboBox.Location = new System.Drawing.Point(149, 53);
            legacyGradeComboBox.Name = "legacyGradeComboBox";
            legacyGradeComboBox.Size = new System.Drawing.Size(216, 23);
            legacyGradeComboBox.TabIndex = 5;
            legacyGradeComboBox.SelectedIndexChanged += AnyValueChanged;
            // 
            // placementLabel
            // 
            placementLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            placementLabel.Location = new System.Drawing.Point(371, 50);
            placementLabel.Name = "placementLabel";
            placementLabel.Size = new System.Drawing.Size(140, 40);
            placementLabel.TabIndex = 6;
            placementLabel.Text = resources.GetString("placementLabel.Text");
            placementLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // placementComboBox
            // 
            placementComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            placementComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            placementComboBox.Location = new System.Drawing.Point(517, 53);
            placementComboBox.Name = "placementComboBox";
            placementComboBox.Size = new System.Drawing.Size(216, 23);
            placementComboBox.TabIndex = 7;
            placementComboBox.SelectedIndexChanged += AnyValueChanged;
            // 
            // optionsLabel
            // 
            optionsLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            optionsLabel.Location = new System.Drawing.Point(3, 90);
            optionsLabel.Name = "optionsLabel";
            optionsLabel.Size = new System.Drawing.Size(140, 40);
            optionsLabel.TabIndex = 8;
            optionsLabel.Text = resources.GetString("optionsLabel.Text");
            optionsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // optionsFlowLayoutPanel
            // 
            settingsTableLayoutPanel.SetColumnSpan(optionsFlowLayoutPanel, 3);
            optionsFlowLayoutPanel.Controls.Add(requirementsCheckBox);
            optionsFlowLayoutPanel.Controls.Add(allAroundCheckBox);
            optionsFlowLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            optionsFlowLayoutPanel.Location = new System.Drawing.Point(149, 93);
            optionsFlowLayoutPanel.Name = "optionsFlowLayoutPanel";
            optionsFlowLayoutPanel.Size = new System.Drawing.Size(584, 34);
            optionsFlowLayoutPanel.TabIndex = 4;
            // 
            // requirementsCheckBox
            // 
            requirementsCheckBox.AutoSize = true;
            requirementsCheckBox.Location = new System.Drawing.Point(3, 7);
            requirementsCheckBox.Margin = new System.Windows.Forms.Padding(3, 7, 20, 3);
            requirementsCheckBox.Name = "requirementsCheckBox";
            requirementsCheckBox.Size = new System.Drawing.Size(107, 19);
            requirementsCheckBox.TabIndex = 0;
            requirementsCheckBox.Text = resources.GetString("requirementsCheckBox.Text");
            requirementsCheckBox.CheckedChanged += AnyValueChanged;
            // 
            // allAroundCheckBox
            // 
            allAroundCheckBox.AutoSize = true;
            allAroundCheckBox.Location = new System.Drawing.Point(133, 7);
            allAroundCheckBox.Margin = new System.Windows.Forms.Padding(3, 7, 3, 3);
            allAroundCheckBox.Name = "allAroundCheckBox";
            allAroundCheckBox.Size = new System.Drawing.Size(50, 19);
            allAroundCheckBox.TabIndex = 1;
            allAroundCheckBox.Text = resources.GetString("allAroundCheckBox.Text");
            allAroundCheckBox.CheckedChanged += AnyValueChanged;
            // 
            // parameterALabel
            // 
            parameterALabel.Dock = System.Windows.Forms.DockStyle.Fill;
            parameterALabel.Location = new System.Drawing.Point(3, 130);
            parameterALabel.Name = "parameterALabel";
            parameterALabel.Size = new System.Drawing.Size(140, 40);
            parameterALabel.TabIndex = 9;
            parameterALabel.Text = resources.GetString("parameterALabel.Text");
            parameterALabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // parameterATextBox
            // 
            parameterATextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            parameterATextBox.Location = new System.Drawing.Point(149, 133);
            parameterATextBox.Name = "parameterATextBox";
            parameterATextBox.Size = new System.Drawing.Size(216, 23);
            parameterATextBox.TabIndex = 10;
            parameterATextBox.TextChanged += AnyValueChanged;
            // 
            // parameterBLabel
            // 
            parameterBLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            parameterBLabel.Location = new System.Drawing.Point(371, 130);
            parameterBLabel.Name = "parameterBLabel";
            parameterBLabel.Size = new System.Drawing.Size(140, 40);
            parameterBLabel.TabIndex = 11;
            parameterBLabel.Text = resources.GetString("parameterBLabel.Text");
            parameterBLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // parameterBTextBox
            // 
            parameterBTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            parameterBTextBox.Location = new System.Drawing.Point(517, 133);
            parameterBTextBox.Name = "parameterBTextBox";
            parameterBTextBox.Size = new System.Drawing.Size(216, 23);
            parameterBTextBox.TabIndex = 12;
            parameterBTextBox.TextChanged += AnyValueChanged;
            // 
            // processingMethodLabel
            // 
            processingMethodLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            processingMethodLabel.Location = new System.Drawing.Point(3, 170);
            processingMethodLabel.Name = "processingMethodLabel";
            processingMethodLabel.Size = new System.Drawing.Size(140, 40);
            processingMethodLabel.TabIndex = 13;
            processingMethodLabel.Text = resources.GetString("processingMethodLabel.Text");
            processingMethodLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // processingMethodTextBox
            // 
            processingMethodTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            processingMethodTextBox.Location = new System.Drawing.Point(149, 173);
            processingMethodTextBox.Name = "processingMethodTextBox";
            processingMethodTextBox.Size = new System.Drawing.Size(216, 23);
            processingMethodTextBox.TabIndex = 14;
            processingMethodTextBox.TextChanged += AnyValueChanged;
            // 
            // layDirectionLabel
            // 
            layDirectionLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            layDirectionLabel.Location = new System.Drawing.Point(371, 170);
            layDirectionLabel.Name = "layDirectionLabel";
            layDirectionLabel.Size = new System.Drawing.Size(140, 40);
            layDirectionLabel.TabIndex = 15;
            layDirectionLabel.Text = resources.GetString("layDirectionLabel.Text");
            layDirectionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // layDirectionComboBox
            // 
            layDirectionComboBox.Dock = System.Windows.Forms.DockStyle.Fill;
            layDirectionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            layDirectionComboBox.Location = new System.Drawing.Point(517, 173);
            layDirectionComboBox.Name = "layDirectionComboBox";
            layDirectionComboBox.Size = new System.Drawing.Size(216, 23);
            layDirectionComboBox.TabIndex = 16;
            layDirectionComboBox.SelectedIndexChanged += AnyValueChanged;
            // 
            // machiningAllowanceLabel
            // 
            machiningAllowanceLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            machiningAllowanceLabel.Location = new System.Drawing.Point(3, 210);
            machiningAllowanceLabel.Name = "machiningAllowanceLabel";
            machiningAllowanceLabel.Size = new System.Drawing.Size(140, 40);
            machiningAllowanceLabel.TabIndex = 17;
            machiningAllowanceLabel.Text = resources.GetString("machiningAllowanceLabel.Text");
            machiningAllowanceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // machiningAllowanceTextBox
            // 
            machiningAllowanceTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            machiningAllowanceTextBox.Location = new System.Drawing.Point(149, 213);
            machiningAllowanceTextBox.Name = "machiningAllowanceTextBox";
            machiningAllowanceTextBox.Size = new System.Drawing.Size(216, 23);
            machiningAllowanceTextBox.TabIndex = 18;
            machiningAllowanceTextBox.TextChanged += AnyValueChanged;
            // 
            // removalInstructionLabel
            // 
            removalInstructionLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            removalInstructionLabel.Location = new System.Drawing.Point(371, 210);
            removalInstructionLabel.Name = "removalInstructionLabel";
            removalInstructionLabel.Size = new System.Drawing.Size(140, 40);
            removalInstructionLabel.TabIndex = 19;
            removalInstructionLabel.Text = resources.GetString("removalInstructionLabel.Text");
            removalInstructionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // removalInstructionTextBox
            // 
            removalInstructionTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            removalInstructionTextBox.Location = new System.Drawing.Point(517, 213);
            removalInstructionTextBox.Name = "removalInstructionTextBox";
            removalInstructionTextBox.Size = new System.Drawing.Size(216, 23);
            removalInstructionTextBox.TabIndex = 20;
            removalInstructionTextBox.TextChanged += AnyValueChanged;
            // 
            // scaleLabel
            // 
            scaleLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            scaleLabel.Location = new System.Drawing.Point(3, 250);
            scaleLabel.Name = "scaleLabel";
            scaleLabel.Size = new System.Drawing.Size(140, 40);
            scaleLabel.TabIndex = 21;
            scaleLabel.Text = resources.GetString("scaleLabel.Text");
            scaleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // scaleNumericUpDown
            // 
            scaleNumericUpDown.DecimalPlaces = 2;
            scaleNumericUpDown.Dock = System.Windows.Forms.DockStyle.Fill;
            scaleNumericUpDown.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            scaleNumericUpDown.Location = new System.Drawing.Point(149, 253);
            scaleNumericUpDown.Minimum = new decimal(new int[] { 1, 0, 0, 65536 });
            scaleNumericUpDown.Name = "scaleNumericUpDown";
            scaleNumericUpDown.Size = new System.Drawing.Size(216, 23);
            scaleNumericUpDown.TabIndex = 12;
            scaleNumericUpDown.Value = new decimal(new int[] { 1, 0, 0, 0 });
            scaleNumericUpDown.ValueChanged += AnyValueChanged;
            // 
            // buttonFlowLayoutPanel
            // 
            buttonFlowLayoutPanel.Controls.Add(cancelButton);
            buttonFlowLayoutPanel.Controls.Add(okButton);
            buttonFlowLayoutPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            buttonFlowLayoutPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            buttonFlowLayoutPanel.Location = new System.Drawing.Point(12, 487);
            buttonFlowLayoutPanel.Name = "buttonFlowLayoutPanel";
            buttonFlowLayoutPanel.Padding = new System.Windows.Forms.Padding(0, 8, 0, 0);
            buttonFlowLayoutPanel.Size = new System.Drawing.Size(736, 45);
            buttonFlowLayoutPanel.TabIndex = 2;
            // 
            // cancelButton
            // 
            cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            cancelButton.Location = new System.Drawing.Point(658, 11);
            cancelButton.Name = "cancelButton";
            cancelButton.Size = new System.Drawing.Size(75, 28);
            cancelButton.TabIndex = 0;
            cancelButton.Text = resources.GetString("cancelButton.Text");
            // 
            // okButton
            // 
            okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            okButton.Location = new System.Drawing.Point(577, 11);
            okButton.Name = "okButton";
            okButton.Size = new System.Drawing.Size(75, 28);
            okButton.TabIndex = 1;
            okButton.Text = "OK";
            // 
            // SurfaceFinishDialog
            // 
            AcceptButton = okButton;
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = cancelButton;
            ClientSize = new System.Drawing.Size(760, 544);
            Controls.Add(buttonFlowLayoutPanel);
            Controls.Add(settingsTableLayoutPanel);
            Controls.Add(previewGroupBox);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SurfaceFinishDialog";
            Padding = new System.Windows.Forms.Padding(12);
            ShowIcon = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = resources.GetString("$this.Text");
            previewGroupBox.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)previewPictureBox).EndInit();
            settingsTableLayoutPanel.ResumeLayout(false);
            settingsTableLayoutPanel.PerformLayout();
            optionsFlowLayoutPanel.ResumeLayout(false);
            optionsFlowLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)scaleNumericUpDown).EndInit();
            buttonFlowLayoutPanel.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.GroupBox previewGroupBox;
        private System.Windows.Forms.PictureBox previewPictureBox;
        private System.Windows.Forms.TableLayoutPanel settingsTableLayoutPanel;
        private System.Windows.Forms.Label standardLabel;
        private System.Windows.Forms.ComboBox standardComboBox;
        private System.Windows.Forms.Label symbolLabel;
        private System.Windows.Forms.ComboBox symbolComboBox;
        private System.Windows.Forms.Label legacyGradeLabel;
        private System.Windows.Forms.ComboBox legacyGradeComboBox;
        private System.Windows.Forms.Label placementLabel;
        private System.Windows.Forms.ComboBox placementComboBox;
        private System.Windows.Forms.Label optionsLabel;
        private System.Windows.Forms.FlowLayoutPanel optionsFlowLayoutPanel;
        private System.Windows.Forms.CheckBox requirementsCheckBox;
        private System.Windows.Forms.CheckBox allAroundCheckBox;
        private System.Windows.Forms.Label parameterALabel;
        private System.Windows.Forms.TextBox parameterATextBox;
        private System.Windows.Forms.Label parameterBLabel;
        private System.Windows.Forms.TextBox parameterBTextBox;
        private System.Windows.Forms.Label processingMethodLabel;
        private System.Windows.Forms.TextBox processingMethodTextBox;
        private System.Windows.Forms.Label layDirectionLabel;
        private System.Windows.Forms.ComboBox layDirectionComboBox;
        private System.Windows.Forms.Label machiningAllowanceLabel;
        private System.Windows.Forms.TextBox machiningAllowanceTextBox;
        private System.Windows.Forms.Label removalInstructionLabel;
        private System.Windows.Forms.TextBox removalInstructionTextBox;
        private System.Windows.Forms.Label scaleLabel;
        private System.Windows.Forms.NumericUpDown scaleNumericUpDown;
        private System.Windows.Forms.FlowLayoutPanel buttonFlowLayoutPanel;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Button okButton;
    }
}
