<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisMembersForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Friend WithEvents materialLabel As System.Windows.Forms.Label
    Friend WithEvents timeLabel As System.Windows.Forms.Label
    Friend WithEvents deformationLabel As System.Windows.Forms.Label
    Friend WithEvents nodeLabel As System.Windows.Forms.Label
    Friend WithEvents resultLabel As System.Windows.Forms.Label
    Friend WithEvents NumberColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents XColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents YColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ZColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FixXColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FixYColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FixZColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FixRXColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FixRYColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FixRZColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FXColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FYColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FZColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MXColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MYColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MZColumn As System.Windows.Forms.DataGridViewTextBoxColumn

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents InputsPanel As Panel
    Friend WithEvents MaterialCombo As ComboBox
    Friend WithEvents SectionGrid As PropertyGrid
    Friend WithEvents ImportButton As Button
    Friend WithEvents NotesLabel As Label
    Friend WithEvents NodesGrid As DataGridView
    Friend WithEvents Preview As AnalysisMemberPreviewControl
    Friend WithEvents ViewToolbar As AnalysisViewToolbar
    Friend WithEvents ResultsGrid As DataGridView
    Friend WithEvents ResultModeCombo As ComboBox
    Friend WithEvents DeformationInput As NumericUpDown
    Friend WithEvents TimeoutInput As NumericUpDown
    Friend WithEvents RunButton As Button
    Friend WithEvents CancelWorkButton As Button
    Friend WithEvents SaveButton As Button
    Friend WithEvents ExportButton As Button
    Friend WithEvents StatusLabel As Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisMembersForm))
        Me.InputsPanel = New System.Windows.Forms.Panel()
        Me.materialLabel = New System.Windows.Forms.Label()
        Me.MaterialCombo = New System.Windows.Forms.ComboBox()
        Me.SectionGrid = New System.Windows.Forms.PropertyGrid()
        Me.ImportButton = New System.Windows.Forms.Button()
        Me.timeLabel = New System.Windows.Forms.Label()
        Me.TimeoutInput = New System.Windows.Forms.NumericUpDown()
        Me.NotesLabel = New System.Windows.Forms.Label()
        Me.NodesGrid = New System.Windows.Forms.DataGridView()
        Me.Preview = New CyneVia.AnalysisMemberPreviewControl()
        Me.ViewToolbar = New CyneVia.AnalysisViewToolbar()
        Me.ResultsGrid = New System.Windows.Forms.DataGridView()
        Me.ResultModeCombo = New System.Windows.Forms.ComboBox()
        Me.DeformationInput = New System.Windows.Forms.NumericUpDown()
        Me.RunButton = New System.Windows.Forms.Button()
        Me.CancelWorkButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.deformationLabel = New System.Windows.Forms.Label()
        Me.nodeLabel = New System.Windows.Forms.Label()
        Me.resultLabel = New System.Windows.Forms.Label()
        Me.InputsPanel.SuspendLayout()
        CType(Me.TimeoutInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NodesGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DeformationInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'InputsPanel
        '
        Me.InputsPanel.Controls.Add(Me.materialLabel)
        Me.InputsPanel.Controls.Add(Me.MaterialCombo)
        Me.InputsPanel.Controls.Add(Me.SectionGrid)
        Me.InputsPanel.Controls.Add(Me.ImportButton)
        Me.InputsPanel.Controls.Add(Me.timeLabel)
        Me.InputsPanel.Controls.Add(Me.TimeoutInput)
        Me.InputsPanel.Location = New System.Drawing.Point(12, 12)
        Me.InputsPanel.Name = "InputsPanel"
        Me.InputsPanel.Size = New System.Drawing.Size(315, 390)
        Me.InputsPanel.TabIndex = 0
        '
        'materialLabel
        '
        Me.materialLabel.Location = New System.Drawing.Point(0, 0)
        Me.materialLabel.Name = "materialLabel"
        Me.materialLabel.Size = New System.Drawing.Size(300, 22)
        Me.materialLabel.TabIndex = 0
        Me.materialLabel.Text = resources.GetString("materialLabel.Text")
        '
        'MaterialCombo
        '
        Me.MaterialCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MaterialCombo.Location = New System.Drawing.Point(0, 24)
        Me.MaterialCombo.Name = "MaterialCombo"
        Me.MaterialCombo.Size = New System.Drawing.Size(312, 23)
        Me.MaterialCombo.TabIndex = 1
        '
        'SectionGrid
        '
        Me.SectionGrid.Location = New System.Drawing.Point(0, 60)
        Me.SectionGrid.Name = "SectionGrid"
        Me.SectionGrid.PropertySort = System.Windows.Forms.PropertySort.NoSort
        Me.SectionGrid.Size = New System.Drawing.Size(312, 252)
        Me.SectionGrid.TabIndex = 2
        Me.SectionGrid.ToolbarVisible = False
        '
        'ImportButton
        '
        Me.ImportButton.Location = New System.Drawing.Point(0, 320)
        Me.ImportButton.Name = "ImportButton"
        Me.ImportButton.Size = New System.Drawing.Size(312, 32)
        Me.ImportButton.TabIndex = 3
        Me.ImportButton.Text = resources.GetString("ImportButton.Text")
        '
        'timeLabel
        '
        Me.timeLabel.Location = New System.Drawing.Point(0, 362)
        Me.timeLabel.Name = "timeLabel"
        Me.timeLabel.Size = New System.Drawing.Size(178, 24)
        Me.timeLabel.TabIndex = 4
        Me.timeLabel.Text = resources.GetString("timeLabel.Text")
        '
        'TimeoutInput
        '
        Me.TimeoutInput.Location = New System.Drawing.Point(184, 360)
        Me.TimeoutInput.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
        Me.TimeoutInput.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.TimeoutInput.Name = "TimeoutInput"
        Me.TimeoutInput.Size = New System.Drawing.Size(128, 23)
        Me.TimeoutInput.TabIndex = 5
        Me.TimeoutInput.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'NotesLabel
        '
        Me.NotesLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NotesLabel.Location = New System.Drawing.Point(563, 329)
        Me.NotesLabel.Name = "NotesLabel"
        Me.NotesLabel.Size = New System.Drawing.Size(625, 87)
        Me.NotesLabel.TabIndex = 5
        Me.NotesLabel.Text = resources.GetString("NotesLabel.Text")
        '
        'NodesGrid
        '
        Me.NodesGrid.AllowUserToAddRows = False
        Me.NodesGrid.AllowUserToDeleteRows = False
        Me.NodesGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NodesGrid.BackgroundColor = System.Drawing.Color.White
        Me.NodesGrid.Location = New System.Drawing.Point(12, 438)
        Me.NodesGrid.MultiSelect = False
        Me.NodesGrid.Name = "NodesGrid"
        Me.NodesGrid.RowHeadersVisible = False
        Me.NodesGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.NodesGrid.Size = New System.Drawing.Size(1176, 154)
        Me.NodesGrid.TabIndex = 7
        '
        'Preview
        '
        Me.Preview.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Preview.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(49, Byte), Integer))
        Me.Preview.ForeColor = System.Drawing.Color.White
        Me.Preview.Location = New System.Drawing.Point(339, 47)
        Me.Preview.Name = "Preview"
        Me.Preview.Size = New System.Drawing.Size(849, 275)
        Me.Preview.TabIndex = 2
        '
        'ViewToolbar
        '
        Me.ViewToolbar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ViewToolbar.Location = New System.Drawing.Point(339, 12)
        Me.ViewToolbar.Name = "ViewToolbar"
        Me.ViewToolbar.Size = New System.Drawing.Size(849, 30)
        Me.ViewToolbar.TabIndex = 1
        '
        'ResultsGrid
        '
        Me.ResultsGrid.AllowUserToAddRows = False
        Me.ResultsGrid.AllowUserToDeleteRows = False
        Me.ResultsGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ResultsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.ResultsGrid.BackgroundColor = System.Drawing.Color.White
        Me.ResultsGrid.Location = New System.Drawing.Point(12, 634)
        Me.ResultsGrid.Name = "ResultsGrid"
        Me.ResultsGrid.ReadOnly = True
        Me.ResultsGrid.RowHeadersVisible = False
        Me.ResultsGrid.Size = New System.Drawing.Size(1176, 128)
        Me.ResultsGrid.TabIndex = 10
        '
        'ResultModeCombo
        '
        Me.ResultModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ResultModeCombo.Items.AddRange(New Object() {"節点変位・反力（全体座標）", "部材力（部材の局所座標）"})
        Me.ResultModeCombo.Location = New System.Drawing.Point(65, 600)
        Me.ResultModeCombo.Name = "ResultModeCombo"
        Me.ResultModeCombo.Size = New System.Drawing.Size(260, 23)
        Me.ResultModeCombo.TabIndex = 9
        '
        'DeformationInput
        '
        Me.DeformationInput.Location = New System.Drawing.Point(450, 330)
        Me.DeformationInput.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.DeformationInput.Name = "DeformationInput"
        Me.DeformationInput.Size = New System.Drawing.Size(100, 23)
        Me.DeformationInput.TabIndex = 4
        Me.DeformationInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'RunButton
        '
        Me.RunButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RunButton.Location = New System.Drawing.Point(12, 810)
        Me.RunButton.Name = "RunButton"
        Me.RunButton.Size = New System.Drawing.Size(142, 34)
        Me.RunButton.TabIndex = 12
        Me.RunButton.Text = resources.GetString("RunButton.Text")
        '
        'CancelWorkButton
        '
        Me.CancelWorkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CancelWorkButton.Enabled = False
        Me.CancelWorkButton.Location = New System.Drawing.Point(165, 810)
        Me.CancelWorkButton.Name = "CancelWorkButton"
        Me.CancelWorkButton.Size = New System.Drawing.Size(112, 34)
        Me.CancelWorkButton.TabIndex = 13
        Me.CancelWorkButton.Text = resources.GetString("CancelWorkButton.Text")
        '
        'SaveButton
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.Location = New System.Drawing.Point(819, 810)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(180, 34)
        Me.SaveButton.TabIndex = 14
        Me.SaveButton.Text = resources.GetString("SaveButton.Text")
        '
        'ExportButton
        '
        Me.ExportButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExportButton.Enabled = False
        Me.ExportButton.Location = New System.Drawing.Point(1009, 810)
        Me.ExportButton.Name = "ExportButton"
        Me.ExportButton.Size = New System.Drawing.Size(179, 34)
        Me.ExportButton.TabIndex = 15
        Me.ExportButton.Text = resources.GetString("ExportButton.Text")
        '
        'StatusLabel
        '
        Me.StatusLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusLabel.Location = New System.Drawing.Point(12, 774)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(1176, 30)
        Me.StatusLabel.TabIndex = 11
        Me.StatusLabel.Text = resources.GetString("StatusLabel.Text")
        '
        'deformationLabel
        '
        Me.deformationLabel.Location = New System.Drawing.Point(339, 332)
        Me.deformationLabel.Name = "deformationLabel"
        Me.deformationLabel.Size = New System.Drawing.Size(110, 24)
        Me.deformationLabel.TabIndex = 3
        Me.deformationLabel.Text = resources.GetString("deformationLabel.Text")
        '
        'nodeLabel
        '
        Me.nodeLabel.Location = New System.Drawing.Point(12, 414)
        Me.nodeLabel.Name = "nodeLabel"
        Me.nodeLabel.Size = New System.Drawing.Size(850, 22)
        Me.nodeLabel.TabIndex = 6
        Me.nodeLabel.Text = resources.GetString("nodeLabel.Text")
        '
        'resultLabel
        '
        Me.resultLabel.Location = New System.Drawing.Point(12, 604)
        Me.resultLabel.Name = "resultLabel"
        Me.resultLabel.Size = New System.Drawing.Size(50, 24)
        Me.resultLabel.TabIndex = 8
        Me.resultLabel.Text = resources.GetString("resultLabel.Text")
        '
        'AnalysisMembersForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1200, 856)
        Me.Controls.Add(Me.InputsPanel)
        Me.Controls.Add(Me.ViewToolbar)
        Me.Controls.Add(Me.Preview)
        Me.Controls.Add(Me.deformationLabel)
        Me.Controls.Add(Me.DeformationInput)
        Me.Controls.Add(Me.NotesLabel)
        Me.Controls.Add(Me.nodeLabel)
        Me.Controls.Add(Me.NodesGrid)
        Me.Controls.Add(Me.resultLabel)
        Me.Controls.Add(Me.ResultModeCombo)
        Me.Controls.Add(Me.ResultsGrid)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.RunButton)
        Me.Controls.Add(Me.CancelWorkButton)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.ExportButton)
        Me.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1050, 860)
        Me.Name = "AnalysisMembersForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = resources.GetString("$this.Text")
        Me.InputsPanel.ResumeLayout(False)
        CType(Me.TimeoutInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NodesGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DeformationInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
