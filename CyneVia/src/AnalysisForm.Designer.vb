Partial Class AnalysisForm
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。

    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisForm))
		Me.LoadSummaryTips = New System.Windows.Forms.ToolTip(Me.components)
		Me.ClearSelectionButton = New System.Windows.Forms.Button
		Me.LoadSummaryLabel = New System.Windows.Forms.Label
		Me.InputsPanel = New System.Windows.Forms.Panel
		Me.ModeLabel = New System.Windows.Forms.Label
		Me.ModeCombo = New System.Windows.Forms.ComboBox
		Me.MaterialLabel = New System.Windows.Forms.Label
		Me.MaterialCombo = New System.Windows.Forms.ComboBox
		Me.MaterialSummaryLabel = New System.Windows.Forms.Label
		Me.AssemblyButton = New System.Windows.Forms.Button
		Me.BodyDisplayCombo = New System.Windows.Forms.ComboBox
		Me.SettingsGrid = New System.Windows.Forms.PropertyGrid
		Me.ImportSelectionButton = New System.Windows.Forms.Button
		Me.MeshButton = New System.Windows.Forms.Button
		Me.SnapshotLabel = New System.Windows.Forms.Label
		Me.Preview = New AnalysisPreviewControl
		Me.ViewToolbar = New AnalysisViewToolbar
		Me.DeformationToolbar = New AnalysisDeformationToolbar
		Me.ResultFieldCombo = New System.Windows.Forms.ComboBox
		Me.ResultLabel = New System.Windows.Forms.Label
		Me.SymbolsCheck = New System.Windows.Forms.CheckBox
		Me.MeshLinesCheck = New System.Windows.Forms.CheckBox
		Me.SaveImageButton = New System.Windows.Forms.Button
		Me.PrintImageButton = New System.Windows.Forms.Button
		Me.TargetModeLabel = New System.Windows.Forms.Label
		Me.TargetModeCombo = New System.Windows.Forms.ComboBox
		Me.RefineAreaButton = New System.Windows.Forms.Button
		Me.ClearRefinementsButton = New System.Windows.Forms.Button
		Me.BoundaryCombo = New System.Windows.Forms.ComboBox
		Me.BoundaryLabel = New System.Windows.Forms.Label
		Me.ConditionTypeCombo = New System.Windows.Forms.ComboBox
		Me.AddConditionButton = New System.Windows.Forms.Button
		Me.DeleteConditionButton = New System.Windows.Forms.Button
		Me.ConditionsGrid = New System.Windows.Forms.DataGridView
		Me.UnitsLabel = New System.Windows.Forms.Label
		Me.RunButton = New System.Windows.Forms.Button
		Me.CancelWorkButton = New System.Windows.Forms.Button
		Me.SaveStudyButton = New System.Windows.Forms.Button
		Me.ExportButton = New System.Windows.Forms.Button
		Me.StatusLabel = New System.Windows.Forms.Label
		Me.InputsPanel.SuspendLayout()
		CType(Me.ConditionsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'ClearSelectionButton
		'
		Me.ClearSelectionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.ClearSelectionButton.Enabled = False
		Me.ClearSelectionButton.Location = New System.Drawing.Point(988, 440)
		Me.ClearSelectionButton.Name = "ClearSelectionButton"
		Me.ClearSelectionButton.Size = New System.Drawing.Size(100, 33)
		Me.ClearSelectionButton.TabIndex = 26
		Me.ClearSelectionButton.Text = resources.GetString("ClearSelectionButton.Text")
		Me.LoadSummaryTips.SetToolTip(Me.ClearSelectionButton, resources.GetString("ClearSelectionButton.ToolTip"))
		'
		'LoadSummaryLabel
		'
		Me.LoadSummaryLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LoadSummaryLabel.AutoEllipsis = True
		Me.LoadSummaryLabel.Location = New System.Drawing.Point(388, 478)
		Me.LoadSummaryLabel.Name = "LoadSummaryLabel"
		Me.LoadSummaryLabel.Size = New System.Drawing.Size(838, 23)
		Me.LoadSummaryLabel.TabIndex = 25
		Me.LoadSummaryLabel.Text = resources.GetString("LoadSummaryLabel.Text")
		'
		'InputsPanel
		'
		Me.InputsPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.InputsPanel.Controls.Add(Me.ModeLabel)
		Me.InputsPanel.Controls.Add(Me.ModeCombo)
		Me.InputsPanel.Controls.Add(Me.MaterialLabel)
		Me.InputsPanel.Controls.Add(Me.MaterialSummaryLabel)
		Me.InputsPanel.Controls.Add(Me.MaterialCombo)
		Me.InputsPanel.Controls.Add(Me.AssemblyButton)
		Me.InputsPanel.Controls.Add(Me.BodyDisplayCombo)
		Me.InputsPanel.Controls.Add(Me.SettingsGrid)
		Me.InputsPanel.Controls.Add(Me.ImportSelectionButton)
		Me.InputsPanel.Controls.Add(Me.MeshButton)
		Me.InputsPanel.Controls.Add(Me.SnapshotLabel)
		Me.InputsPanel.Location = New System.Drawing.Point(12, 12)
		Me.InputsPanel.Name = "InputsPanel"
		Me.InputsPanel.Size = New System.Drawing.Size(358, 691)
		Me.InputsPanel.TabIndex = 0
		'
		'ModeLabel
		'
		Me.ModeLabel.Location = New System.Drawing.Point(4, 6)
		Me.ModeLabel.Name = "ModeLabel"
		Me.ModeLabel.Size = New System.Drawing.Size(98, 23)
		Me.ModeLabel.TabIndex = 0
		Me.ModeLabel.Text = resources.GetString("ModeLabel.Text")
		'
		'ModeCombo
		'
		Me.ModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ModeCombo.Location = New System.Drawing.Point(104, 3)
		Me.ModeCombo.Name = "ModeCombo"
		Me.ModeCombo.Size = New System.Drawing.Size(246, 23)
		Me.ModeCombo.TabIndex = 1
		'
		'MaterialLabel
		'
		Me.MaterialLabel.Location = New System.Drawing.Point(4, 46)
		Me.MaterialLabel.Name = "MaterialLabel"
		Me.MaterialLabel.Size = New System.Drawing.Size(90, 23)
		Me.MaterialLabel.TabIndex = 2
		Me.MaterialLabel.Text = resources.GetString("MaterialLabel.Text")
		'
		'MaterialSummaryLabel
		'
		Me.MaterialSummaryLabel.Location = New System.Drawing.Point(104, 46)
		Me.MaterialSummaryLabel.Size = New System.Drawing.Size(246, 23)
		Me.MaterialSummaryLabel.Text = resources.GetString("MaterialSummaryLabel.Text")
		Me.MaterialSummaryLabel.Visible = False
		'
		'MaterialCombo
		'
		Me.MaterialCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.MaterialCombo.DropDownWidth = 380
		Me.MaterialCombo.Location = New System.Drawing.Point(104, 43)
		Me.MaterialCombo.Name = "MaterialCombo"
		Me.MaterialCombo.Size = New System.Drawing.Size(246, 23)
		Me.MaterialCombo.TabIndex = 3
		'
		'AssemblyButton
		'
		Me.AssemblyButton.Name = "AssemblyButton"
		Me.AssemblyButton.Text = resources.GetString("AssemblyButton.Text")
		Me.AssemblyButton.Location = New System.Drawing.Point(4, 77)
		Me.AssemblyButton.Size = New System.Drawing.Size(346, 30)
		Me.AssemblyButton.Visible = False
		'
		'BodyDisplayCombo
		'
		Me.BodyDisplayCombo.Name = "BodyDisplayCombo"
		Me.BodyDisplayCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.BodyDisplayCombo.Location = New System.Drawing.Point(4, 113)
		Me.BodyDisplayCombo.Size = New System.Drawing.Size(346, 23)
		Me.BodyDisplayCombo.Visible = False
		'
		'SettingsGrid
		'
		Me.SettingsGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.SettingsGrid.Location = New System.Drawing.Point(4, 86)
		Me.SettingsGrid.Name = "SettingsGrid"
		Me.SettingsGrid.PropertySort = System.Windows.Forms.PropertySort.Categorized
		Me.SettingsGrid.Size = New System.Drawing.Size(346, 431)
		Me.SettingsGrid.TabIndex = 4
		Me.SettingsGrid.ToolbarVisible = False
		'
		'ImportSelectionButton
		'
		Me.ImportSelectionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.ImportSelectionButton.Location = New System.Drawing.Point(4, 529)
		Me.ImportSelectionButton.Name = "ImportSelectionButton"
		Me.ImportSelectionButton.Size = New System.Drawing.Size(164, 36)
		Me.ImportSelectionButton.TabIndex = 5
		Me.ImportSelectionButton.Text = resources.GetString("ImportSelectionButton.Text")
		'
		'MeshButton
		'
		Me.MeshButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.MeshButton.Location = New System.Drawing.Point(182, 529)
		Me.MeshButton.Name = "MeshButton"
		Me.MeshButton.Size = New System.Drawing.Size(168, 36)
		Me.MeshButton.TabIndex = 6
		Me.MeshButton.Text = resources.GetString("MeshButton.Text")
		'
		'SnapshotLabel
		'
		Me.SnapshotLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.SnapshotLabel.Location = New System.Drawing.Point(4, 581)
		Me.SnapshotLabel.Name = "SnapshotLabel"
		Me.SnapshotLabel.Size = New System.Drawing.Size(346, 106)
		Me.SnapshotLabel.TabIndex = 7
		Me.SnapshotLabel.Text = resources.GetString("SnapshotLabel.Text")
		'
		'Preview
		'
		Me.Preview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Preview.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(49, Byte), Integer))
		Me.Preview.ForeColor = System.Drawing.Color.White
		Me.Preview.Location = New System.Drawing.Point(384, 118)
		Me.Preview.Name = "Preview"
		Me.Preview.Size = New System.Drawing.Size(844, 315)
		Me.Preview.TabIndex = 8
		'
		'ViewToolbar
		'
		Me.ViewToolbar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ViewToolbar.Location = New System.Drawing.Point(384, 49)
		Me.ViewToolbar.Name = "ViewToolbar"
		Me.ViewToolbar.Size = New System.Drawing.Size(644, 30)
		Me.ViewToolbar.TabIndex = 5
		'
		'DeformationToolbar
		'
		Me.DeformationToolbar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.DeformationToolbar.Location = New System.Drawing.Point(384, 84)
		Me.DeformationToolbar.Name = "DeformationToolbar"
		Me.DeformationToolbar.Size = New System.Drawing.Size(844, 32)
		Me.DeformationToolbar.TabIndex = 27
		'
		'ResultFieldCombo
		'
		Me.ResultFieldCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ResultFieldCombo.Location = New System.Drawing.Point(468, 12)
		Me.ResultFieldCombo.Name = "ResultFieldCombo"
		Me.ResultFieldCombo.Size = New System.Drawing.Size(160, 23)
		Me.ResultFieldCombo.TabIndex = 2
		'
		'ResultLabel
		'
		Me.ResultLabel.Location = New System.Drawing.Point(388, 16)
		Me.ResultLabel.Name = "ResultLabel"
		Me.ResultLabel.Size = New System.Drawing.Size(74, 24)
		Me.ResultLabel.TabIndex = 1
		Me.ResultLabel.Text = resources.GetString("ResultLabel.Text")
		'
		'SymbolsCheck
		'
		Me.SymbolsCheck.Checked = True
		Me.SymbolsCheck.CheckState = System.Windows.Forms.CheckState.Checked
		Me.SymbolsCheck.Location = New System.Drawing.Point(650, 12)
		Me.SymbolsCheck.Name = "SymbolsCheck"
		Me.SymbolsCheck.Size = New System.Drawing.Size(200, 26)
		Me.SymbolsCheck.TabIndex = 3
		Me.SymbolsCheck.Text = resources.GetString("SymbolsCheck.Text")
		'
		'MeshLinesCheck
		'
		Me.MeshLinesCheck.Checked = True
		Me.MeshLinesCheck.CheckState = System.Windows.Forms.CheckState.Checked
		Me.MeshLinesCheck.Location = New System.Drawing.Point(854, 12)
		Me.MeshLinesCheck.Name = "MeshLinesCheck"
		Me.MeshLinesCheck.Size = New System.Drawing.Size(160, 26)
		Me.MeshLinesCheck.TabIndex = 4
		Me.MeshLinesCheck.Text = resources.GetString("MeshLinesCheck.Text")
		'
		'SaveImageButton
		'
		Me.SaveImageButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SaveImageButton.Location = New System.Drawing.Point(1038, 49)
		Me.SaveImageButton.Name = "SaveImageButton"
		Me.SaveImageButton.Size = New System.Drawing.Size(92, 28)
		Me.SaveImageButton.TabIndex = 6
		Me.SaveImageButton.Text = resources.GetString("SaveImageButton.Text")
		'
		'PrintImageButton
		'
		Me.PrintImageButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.PrintImageButton.Location = New System.Drawing.Point(1140, 49)
		Me.PrintImageButton.Name = "PrintImageButton"
		Me.PrintImageButton.Size = New System.Drawing.Size(88, 28)
		Me.PrintImageButton.TabIndex = 7
		Me.PrintImageButton.Text = resources.GetString("PrintImageButton.Text")
		'
		'TargetModeLabel
		'
		Me.TargetModeLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.TargetModeLabel.Location = New System.Drawing.Point(388, 448)
		Me.TargetModeLabel.Name = "TargetModeLabel"
		Me.TargetModeLabel.Size = New System.Drawing.Size(68, 24)
		Me.TargetModeLabel.TabIndex = 21
		Me.TargetModeLabel.Text = resources.GetString("TargetModeLabel.Text")
		'
		'TargetModeCombo
		'
		Me.TargetModeCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.TargetModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.TargetModeCombo.Items.AddRange(New Object() {"辺全体", "辺の範囲（2点）", "節点"})
		Me.TargetModeCombo.Location = New System.Drawing.Point(458, 444)
		Me.TargetModeCombo.Name = "TargetModeCombo"
		Me.TargetModeCombo.Size = New System.Drawing.Size(190, 23)
		Me.TargetModeCombo.TabIndex = 22
		'
		'RefineAreaButton
		'
		Me.RefineAreaButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.RefineAreaButton.Location = New System.Drawing.Point(670, 440)
		Me.RefineAreaButton.Name = "RefineAreaButton"
		Me.RefineAreaButton.Size = New System.Drawing.Size(146, 33)
		Me.RefineAreaButton.TabIndex = 23
		Me.RefineAreaButton.Text = resources.GetString("RefineAreaButton.Text")
		'
		'ClearRefinementsButton
		'
		Me.ClearRefinementsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.ClearRefinementsButton.Location = New System.Drawing.Point(828, 440)
		Me.ClearRefinementsButton.Name = "ClearRefinementsButton"
		Me.ClearRefinementsButton.Size = New System.Drawing.Size(148, 33)
		Me.ClearRefinementsButton.TabIndex = 24
		Me.ClearRefinementsButton.Text = resources.GetString("ClearRefinementsButton.Text")
		'
		'BoundaryCombo
		'
		Me.BoundaryCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.BoundaryCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.BoundaryCombo.Location = New System.Drawing.Point(438, 509)
		Me.BoundaryCombo.Name = "BoundaryCombo"
		Me.BoundaryCombo.Size = New System.Drawing.Size(100, 23)
		Me.BoundaryCombo.TabIndex = 10
		'
		'BoundaryLabel
		'
		Me.BoundaryLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.BoundaryLabel.Location = New System.Drawing.Point(388, 513)
		Me.BoundaryLabel.Name = "BoundaryLabel"
		Me.BoundaryLabel.Size = New System.Drawing.Size(44, 24)
		Me.BoundaryLabel.TabIndex = 9
		Me.BoundaryLabel.Text = resources.GetString("BoundaryLabel.Text")
		'
		'ConditionTypeCombo
		'
		Me.ConditionTypeCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.ConditionTypeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ConditionTypeCombo.Location = New System.Drawing.Point(550, 509)
		Me.ConditionTypeCombo.Name = "ConditionTypeCombo"
		Me.ConditionTypeCombo.Size = New System.Drawing.Size(150, 23)
		Me.ConditionTypeCombo.TabIndex = 11
		'
		'AddConditionButton
		'
		Me.AddConditionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.AddConditionButton.Location = New System.Drawing.Point(716, 505)
		Me.AddConditionButton.Name = "AddConditionButton"
		Me.AddConditionButton.Size = New System.Drawing.Size(112, 33)
		Me.AddConditionButton.TabIndex = 12
		Me.AddConditionButton.Text = resources.GetString("AddConditionButton.Text")
		'
		'DeleteConditionButton
		'
		Me.DeleteConditionButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.DeleteConditionButton.Location = New System.Drawing.Point(840, 505)
		Me.DeleteConditionButton.Name = "DeleteConditionButton"
		Me.DeleteConditionButton.Size = New System.Drawing.Size(112, 33)
		Me.DeleteConditionButton.TabIndex = 13
		Me.DeleteConditionButton.Text = resources.GetString("DeleteConditionButton.Text")
		'
		'ConditionsGrid
		'
		Me.ConditionsGrid.AllowUserToAddRows = false
		Me.ConditionsGrid.AllowUserToDeleteRows = false
		Me.ConditionsGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right)),System.Windows.Forms.AnchorStyles)
		Me.ConditionsGrid.BackgroundColor = System.Drawing.SystemColors.Window
		Me.ConditionsGrid.Location = New System.Drawing.Point(384, 550)
		Me.ConditionsGrid.MultiSelect = false
		Me.ConditionsGrid.Name = "ConditionsGrid"
		Me.ConditionsGrid.RowHeadersVisible = false
		Me.ConditionsGrid.Size = New System.Drawing.Size(844, 121)
		Me.ConditionsGrid.TabIndex = 14
		'
		'UnitsLabel
		'
		Me.UnitsLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.UnitsLabel.Location = New System.Drawing.Point(386, 678)
		Me.UnitsLabel.Name = "UnitsLabel"
		Me.UnitsLabel.Size = New System.Drawing.Size(842, 36)
		Me.UnitsLabel.TabIndex = 15
		'
		'RunButton
		'
		Me.RunButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.RunButton.Location = New System.Drawing.Point(384, 719)
		Me.RunButton.Name = "RunButton"
		Me.RunButton.Size = New System.Drawing.Size(130, 36)
		Me.RunButton.TabIndex = 16
		Me.RunButton.Text = resources.GetString("RunButton.Text")
		'
		'CancelWorkButton
		'
		Me.CancelWorkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.CancelWorkButton.Enabled = false
		Me.CancelWorkButton.Location = New System.Drawing.Point(526, 719)
		Me.CancelWorkButton.Name = "CancelWorkButton"
		Me.CancelWorkButton.Size = New System.Drawing.Size(96, 36)
		Me.CancelWorkButton.TabIndex = 17
		Me.CancelWorkButton.Text = resources.GetString("CancelWorkButton.Text")
		'
		'SaveStudyButton
		'
		Me.SaveStudyButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SaveStudyButton.Location = New System.Drawing.Point(798, 719)
		Me.SaveStudyButton.Name = "SaveStudyButton"
		Me.SaveStudyButton.Size = New System.Drawing.Size(176, 36)
		Me.SaveStudyButton.TabIndex = 18
		Me.SaveStudyButton.Text = resources.GetString("SaveStudyButton.Text")
		'
		'ExportButton
		'
		Me.ExportButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ExportButton.Location = New System.Drawing.Point(990, 719)
		Me.ExportButton.Name = "ExportButton"
		Me.ExportButton.Size = New System.Drawing.Size(152, 36)
		Me.ExportButton.TabIndex = 19
		Me.ExportButton.Text = resources.GetString("ExportButton.Text")
		'
		'StatusLabel
		'
		Me.StatusLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.StatusLabel.Location = New System.Drawing.Point(14, 772)
		Me.StatusLabel.Name = "StatusLabel"
		Me.StatusLabel.Size = New System.Drawing.Size(1214, 38)
		Me.StatusLabel.TabIndex = 20
		Me.StatusLabel.Text = resources.GetString("StatusLabel.Text")
		'
		'AnalysisForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7!, 15!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(1240, 820)
		Me.Controls.Add(Me.InputsPanel)
		Me.Controls.Add(Me.ResultLabel)
		Me.Controls.Add(Me.ResultFieldCombo)
		Me.Controls.Add(Me.SymbolsCheck)
		Me.Controls.Add(Me.MeshLinesCheck)
		Me.Controls.Add(Me.ViewToolbar)
		Me.Controls.Add(Me.DeformationToolbar)
		Me.Controls.Add(Me.SaveImageButton)
		Me.Controls.Add(Me.PrintImageButton)
		Me.Controls.Add(Me.Preview)
		Me.Controls.Add(Me.BoundaryLabel)
		Me.Controls.Add(Me.BoundaryCombo)
		Me.Controls.Add(Me.ConditionTypeCombo)
		Me.Controls.Add(Me.AddConditionButton)
		Me.Controls.Add(Me.DeleteConditionButton)
		Me.Controls.Add(Me.ConditionsGrid)
		Me.Controls.Add(Me.UnitsLabel)
		Me.Controls.Add(Me.RunButton)
		Me.Controls.Add(Me.CancelWorkButton)
		Me.Controls.Add(Me.SaveStudyButton)
		Me.Controls.Add(Me.ExportButton)
		Me.Controls.Add(Me.StatusLabel)
		Me.Controls.Add(Me.TargetModeLabel)
		Me.Controls.Add(Me.TargetModeCombo)
		Me.Controls.Add(Me.RefineAreaButton)
		Me.Controls.Add(Me.ClearRefinementsButton)
		Me.Controls.Add(Me.LoadSummaryLabel)
		Me.Controls.Add(Me.ClearSelectionButton)
		Me.Font = New System.Drawing.Font("Yu Gothic UI", 9!)
		Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
		Me.MinimumSize = New System.Drawing.Size(1120, 740)
		Me.Name = "AnalysisForm"
		Me.ShowInTaskbar = false
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = resources.GetString("$this.Text")
		Me.InputsPanel.ResumeLayout(false)
		CType(Me.ConditionsGrid, System.ComponentModel.ISupportInitialize).EndInit
		Me.ResumeLayout(false)

	End Sub

	Friend WithEvents InputsPanel As Panel
	Friend WithEvents ModeLabel As Label
End Class
