Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisMaterialsForm
    Inherits Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisMaterialsForm))
        Me.MaterialsGrid = New System.Windows.Forms.DataGridView()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.DetailBox = New System.Windows.Forms.TextBox()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.DuplicateButton = New System.Windows.Forms.Button()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.RestoreButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.PathLabel = New System.Windows.Forms.Label()
        CType(Me.MaterialsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MaterialsGrid
        '
        Me.MaterialsGrid.AllowUserToAddRows = False
        Me.MaterialsGrid.AllowUserToDeleteRows = False
        Me.MaterialsGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.MaterialsGrid.BackgroundColor = System.Drawing.SystemColors.[Window]
        Me.MaterialsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.MaterialsGrid.Location = New System.Drawing.Point(16, 52)
        Me.MaterialsGrid.MultiSelect = False
        Me.MaterialsGrid.Name = "MaterialsGrid"
        Me.MaterialsGrid.RowHeadersVisible = False
        Me.MaterialsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.MaterialsGrid.Size = New System.Drawing.Size(1016, 342)
        Me.MaterialsGrid.TabIndex = 1
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescriptionLabel.Location = New System.Drawing.Point(16, 14)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(1016, 34)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = resources.GetString("DescriptionLabel.Text")
        '
        'DetailBox
        '
        Me.DetailBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DetailBox.BackColor = System.Drawing.SystemColors.[Window]
        Me.DetailBox.Location = New System.Drawing.Point(16, 406)
        Me.DetailBox.Multiline = True
        Me.DetailBox.Name = "DetailBox"
        Me.DetailBox.ReadOnly = True
        Me.DetailBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DetailBox.Size = New System.Drawing.Size(1016, 96)
        Me.DetailBox.TabIndex = 2
        '
        'AddButton
        '
        Me.AddButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AddButton.Location = New System.Drawing.Point(16, 514)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(82, 32)
        Me.AddButton.TabIndex = 3
        Me.AddButton.Text = resources.GetString("AddButton.Text")
        '
        'DuplicateButton
        '
        Me.DuplicateButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DuplicateButton.Location = New System.Drawing.Point(106, 514)
        Me.DuplicateButton.Name = "DuplicateButton"
        Me.DuplicateButton.Size = New System.Drawing.Size(82, 32)
        Me.DuplicateButton.TabIndex = 4
        Me.DuplicateButton.Text = resources.GetString("DuplicateButton.Text")
        '
        'DeleteButton
        '
        Me.DeleteButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DeleteButton.Location = New System.Drawing.Point(196, 514)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(82, 32)
        Me.DeleteButton.TabIndex = 5
        Me.DeleteButton.Text = resources.GetString("DeleteButton.Text")
        '
        'RestoreButton
        '
        Me.RestoreButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RestoreButton.Location = New System.Drawing.Point(290, 514)
        Me.RestoreButton.Name = "RestoreButton"
        Me.RestoreButton.Size = New System.Drawing.Size(144, 32)
        Me.RestoreButton.TabIndex = 6
        Me.RestoreButton.Text = resources.GetString("RestoreButton.Text")
        '
        'SaveButton
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.Location = New System.Drawing.Point(826, 514)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(98, 32)
        Me.SaveButton.TabIndex = 7
        Me.SaveButton.Text = resources.GetString("SaveButton.Text")
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Location = New System.Drawing.Point(934, 514)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(98, 32)
        Me.CloseButton.TabIndex = 8
        Me.CloseButton.Text = resources.GetString("CloseButton.Text")
        '
        'StatusLabel
        '
        Me.StatusLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusLabel.Location = New System.Drawing.Point(16, 553)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(1016, 22)
        Me.StatusLabel.TabIndex = 9
        '
        'PathLabel
        '
        Me.PathLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PathLabel.AutoEllipsis = True
        Me.PathLabel.Location = New System.Drawing.Point(16, 579)
        Me.PathLabel.Name = "PathLabel"
        Me.PathLabel.Size = New System.Drawing.Size(1016, 24)
        Me.PathLabel.TabIndex = 10
        '
        'AnalysisMaterialsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1048, 613)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.MaterialsGrid)
        Me.Controls.Add(Me.DetailBox)
        Me.Controls.Add(Me.AddButton)
        Me.Controls.Add(Me.DuplicateButton)
        Me.Controls.Add(Me.DeleteButton)
        Me.Controls.Add(Me.RestoreButton)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.PathLabel)
        Me.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(850, 520)
        Me.Name = "AnalysisMaterialsForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = resources.GetString("$this.Text")
        CType(Me.MaterialsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MaterialsGrid As DataGridView
    Friend WithEvents MaterialNameColumn As DataGridViewTextBoxColumn
    Friend WithEvents YoungColumn As DataGridViewTextBoxColumn
    Friend WithEvents PoissonColumn As DataGridViewTextBoxColumn
    Friend WithEvents DensityColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConductivityColumn As DataGridViewTextBoxColumn
    Friend WithEvents SpecificHeatColumn As DataGridViewTextBoxColumn
    Friend WithEvents ExpansionColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConditionColumn As DataGridViewTextBoxColumn
    Friend WithEvents NotesColumn As DataGridViewTextBoxColumn
    Friend WithEvents SourceColumn As DataGridViewTextBoxColumn
    Friend WithEvents DescriptionLabel As Label
    Friend WithEvents DetailBox As TextBox
    Friend WithEvents AddButton As Button
    Friend WithEvents DuplicateButton As Button
    Friend WithEvents DeleteButton As Button
    Friend WithEvents RestoreButton As Button
    Friend WithEvents SaveButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents StatusLabel As Label
    Friend WithEvents PathLabel As Label
End Class
