<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShortcutSettingsForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            StopCapture()
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShortcutSettingsForm))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.BodyLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.CommandLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.SearchLabel = New System.Windows.Forms.Label()
        Me.SearchBox = New System.Windows.Forms.TextBox()
        Me.CommandsLabel = New System.Windows.Forms.Label()
        Me.CommandTree = New System.Windows.Forms.TreeView()
        Me.AssignmentLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.AssignmentsLabel = New System.Windows.Forms.Label()
        Me.KeyPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.KeyBox = New System.Windows.Forms.ComboBox()
        Me.CtrlBox = New System.Windows.Forms.CheckBox()
        Me.ShiftBox = New System.Windows.Forms.CheckBox()
        Me.AltBox = New System.Windows.Forms.CheckBox()
        Me.ActionPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.CaptureButton = New System.Windows.Forms.Button()
        Me.AssignButton = New System.Windows.Forms.Button()
        Me.CurrentLabel = New System.Windows.Forms.Label()
        Me.AssignmentGrid = New System.Windows.Forms.DataGridView()
        Me.KeyColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CommandColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.BottomPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.ResetButton = New System.Windows.Forms.Button()
        Me.ImportButton = New System.Windows.Forms.Button()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.RootLayout.SuspendLayout()
        Me.BodyLayout.SuspendLayout()
        Me.CommandLayout.SuspendLayout()
        Me.AssignmentLayout.SuspendLayout()
        Me.KeyPanel.SuspendLayout()
        Me.ActionPanel.SuspendLayout()
        CType(Me.AssignmentGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 1
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.Controls.Add(Me.HintLabel, 0, 0)
        Me.RootLayout.Controls.Add(Me.BodyLayout, 0, 1)
        Me.RootLayout.Controls.Add(Me.DescriptionLabel, 0, 2)
        Me.RootLayout.Controls.Add(Me.StatusLabel, 0, 3)
        Me.RootLayout.Controls.Add(Me.BottomPanel, 0, 4)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(12, 12)
        Me.RootLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 5
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 58.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 46.0!))
        Me.RootLayout.Size = New System.Drawing.Size(976, 666)
        Me.RootLayout.TabIndex = 0
        '
        'HintLabel
        '
        Me.HintLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HintLabel.Location = New System.Drawing.Point(3, 0)
        Me.HintLabel.Name = "HintLabel"
        Me.HintLabel.Size = New System.Drawing.Size(970, 48)
        Me.HintLabel.TabIndex = 0
        Me.HintLabel.Text = "コマンドを選び、キーとCtrl／Shift／Altを指定して登録します。文字・数値の入力中は、入力操作を優先します。"
        Me.HintLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BodyLayout
        '
        Me.BodyLayout.ColumnCount = 2
        Me.BodyLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 43.0!))
        Me.BodyLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 57.0!))
        Me.BodyLayout.Controls.Add(Me.CommandLayout, 0, 0)
        Me.BodyLayout.Controls.Add(Me.AssignmentLayout, 1, 0)
        Me.BodyLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BodyLayout.Location = New System.Drawing.Point(0, 48)
        Me.BodyLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.BodyLayout.Name = "BodyLayout"
        Me.BodyLayout.RowCount = 1
        Me.BodyLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BodyLayout.Size = New System.Drawing.Size(976, 466)
        Me.BodyLayout.TabIndex = 1
        '
        'CommandLayout
        '
        Me.CommandLayout.ColumnCount = 1
        Me.CommandLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CommandLayout.Controls.Add(Me.SearchLabel, 0, 0)
        Me.CommandLayout.Controls.Add(Me.SearchBox, 0, 1)
        Me.CommandLayout.Controls.Add(Me.CommandsLabel, 0, 2)
        Me.CommandLayout.Controls.Add(Me.CommandTree, 0, 3)
        Me.CommandLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CommandLayout.Location = New System.Drawing.Point(0, 0)
        Me.CommandLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.CommandLayout.Name = "CommandLayout"
        Me.CommandLayout.Padding = New System.Windows.Forms.Padding(0, 0, 12, 0)
        Me.CommandLayout.RowCount = 4
        Me.CommandLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.CommandLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        Me.CommandLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.CommandLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CommandLayout.Size = New System.Drawing.Size(419, 466)
        Me.CommandLayout.TabIndex = 0
        '
        'SearchLabel
        '
        Me.SearchLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchLabel.Location = New System.Drawing.Point(3, 0)
        Me.SearchLabel.Name = "SearchLabel"
        Me.SearchLabel.Size = New System.Drawing.Size(401, 26)
        Me.SearchLabel.TabIndex = 0
        Me.SearchLabel.Text = "コマンド検索"
        Me.SearchLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SearchBox
        '
        Me.SearchBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchBox.Location = New System.Drawing.Point(3, 29)
        Me.SearchBox.Name = "SearchBox"
        Me.SearchBox.Size = New System.Drawing.Size(401, 23)
        Me.SearchBox.TabIndex = 1
        '
        'CommandsLabel
        '
        Me.CommandsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CommandsLabel.Location = New System.Drawing.Point(3, 60)
        Me.CommandsLabel.Name = "CommandsLabel"
        Me.CommandsLabel.Size = New System.Drawing.Size(401, 28)
        Me.CommandsLabel.TabIndex = 2
        Me.CommandsLabel.Text = "コマンド一覧"
        Me.CommandsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CommandTree
        '
        Me.CommandTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CommandTree.HideSelection = False
        Me.CommandTree.Location = New System.Drawing.Point(3, 91)
        Me.CommandTree.Name = "CommandTree"
        Me.CommandTree.ShowNodeToolTips = True
        Me.CommandTree.Size = New System.Drawing.Size(401, 372)
        Me.CommandTree.TabIndex = 3
        '
        'AssignmentLayout
        '
        Me.AssignmentLayout.ColumnCount = 1
        Me.AssignmentLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.AssignmentLayout.Controls.Add(Me.AssignmentsLabel, 0, 0)
        Me.AssignmentLayout.Controls.Add(Me.KeyPanel, 0, 1)
        Me.AssignmentLayout.Controls.Add(Me.ActionPanel, 0, 2)
        Me.AssignmentLayout.Controls.Add(Me.CurrentLabel, 0, 3)
        Me.AssignmentLayout.Controls.Add(Me.AssignmentGrid, 0, 4)
        Me.AssignmentLayout.Controls.Add(Me.RemoveButton, 0, 5)
        Me.AssignmentLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AssignmentLayout.Location = New System.Drawing.Point(419, 0)
        Me.AssignmentLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.AssignmentLayout.Name = "AssignmentLayout"
        Me.AssignmentLayout.RowCount = 6
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.AssignmentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.AssignmentLayout.Size = New System.Drawing.Size(557, 466)
        Me.AssignmentLayout.TabIndex = 1
        '
        'AssignmentsLabel
        '
        Me.AssignmentsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AssignmentsLabel.Location = New System.Drawing.Point(3, 0)
        Me.AssignmentsLabel.Name = "AssignmentsLabel"
        Me.AssignmentsLabel.Size = New System.Drawing.Size(551, 28)
        Me.AssignmentsLabel.TabIndex = 0
        Me.AssignmentsLabel.Text = "登録済みショートカット"
        Me.AssignmentsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'KeyPanel
        '
        Me.KeyPanel.Controls.Add(Me.KeyBox)
        Me.KeyPanel.Controls.Add(Me.CtrlBox)
        Me.KeyPanel.Controls.Add(Me.ShiftBox)
        Me.KeyPanel.Controls.Add(Me.AltBox)
        Me.KeyPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KeyPanel.Location = New System.Drawing.Point(3, 31)
        Me.KeyPanel.Name = "KeyPanel"
        Me.KeyPanel.Size = New System.Drawing.Size(551, 34)
        Me.KeyPanel.TabIndex = 1
        Me.KeyPanel.WrapContents = False
        '
        'KeyBox
        '
        Me.KeyBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.KeyBox.Location = New System.Drawing.Point(3, 3)
        Me.KeyBox.Name = "KeyBox"
        Me.KeyBox.Size = New System.Drawing.Size(150, 23)
        Me.KeyBox.TabIndex = 0
        '
        'CtrlBox
        '
        Me.CtrlBox.AutoSize = True
        Me.CtrlBox.Location = New System.Drawing.Point(164, 7)
        Me.CtrlBox.Margin = New System.Windows.Forms.Padding(8, 7, 3, 3)
        Me.CtrlBox.Name = "CtrlBox"
        Me.CtrlBox.Size = New System.Drawing.Size(44, 19)
        Me.CtrlBox.TabIndex = 1
        Me.CtrlBox.Text = "Ctrl"
        '
        'ShiftBox
        '
        Me.ShiftBox.AutoSize = True
        Me.ShiftBox.Location = New System.Drawing.Point(219, 7)
        Me.ShiftBox.Margin = New System.Windows.Forms.Padding(8, 7, 3, 3)
        Me.ShiftBox.Name = "ShiftBox"
        Me.ShiftBox.Size = New System.Drawing.Size(50, 19)
        Me.ShiftBox.TabIndex = 2
        Me.ShiftBox.Text = "Shift"
        '
        'AltBox
        '
        Me.AltBox.AutoSize = True
        Me.AltBox.Location = New System.Drawing.Point(280, 7)
        Me.AltBox.Margin = New System.Windows.Forms.Padding(8, 7, 3, 3)
        Me.AltBox.Name = "AltBox"
        Me.AltBox.Size = New System.Drawing.Size(41, 19)
        Me.AltBox.TabIndex = 3
        Me.AltBox.Text = "Alt"
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.CaptureButton)
        Me.ActionPanel.Controls.Add(Me.AssignButton)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ActionPanel.Location = New System.Drawing.Point(3, 71)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(551, 36)
        Me.ActionPanel.TabIndex = 2
        Me.ActionPanel.WrapContents = False
        '
        'CaptureButton
        '
        Me.CaptureButton.AutoSize = True
        Me.CaptureButton.Location = New System.Drawing.Point(3, 3)
        Me.CaptureButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.CaptureButton.Name = "CaptureButton"
        Me.CaptureButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.CaptureButton.Size = New System.Drawing.Size(116, 34)
        Me.CaptureButton.TabIndex = 0
        Me.CaptureButton.Text = "キーを押して指定"
        Me.CaptureButton.UseVisualStyleBackColor = True
        '
        'AssignButton
        '
        Me.AssignButton.AutoSize = True
        Me.AssignButton.Location = New System.Drawing.Point(125, 3)
        Me.AssignButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.AssignButton.Name = "AssignButton"
        Me.AssignButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.AssignButton.Size = New System.Drawing.Size(110, 34)
        Me.AssignButton.TabIndex = 1
        Me.AssignButton.Text = "登録／変更"
        Me.AssignButton.UseVisualStyleBackColor = True
        '
        'CurrentLabel
        '
        Me.CurrentLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CurrentLabel.Location = New System.Drawing.Point(3, 110)
        Me.CurrentLabel.Name = "CurrentLabel"
        Me.CurrentLabel.Size = New System.Drawing.Size(551, 40)
        Me.CurrentLabel.TabIndex = 3
        Me.CurrentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AssignmentGrid
        '
        Me.AssignmentGrid.AllowUserToAddRows = False
        Me.AssignmentGrid.AllowUserToDeleteRows = False
        Me.AssignmentGrid.AllowUserToResizeRows = False
        Me.AssignmentGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.AssignmentGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AssignmentGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.AssignmentGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.AssignmentGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.KeyColumn, Me.CommandColumn})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.AssignmentGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.AssignmentGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AssignmentGrid.Location = New System.Drawing.Point(3, 153)
        Me.AssignmentGrid.MultiSelect = False
        Me.AssignmentGrid.Name = "AssignmentGrid"
        Me.AssignmentGrid.ReadOnly = True
        Me.AssignmentGrid.RowHeadersVisible = False
        Me.AssignmentGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.AssignmentGrid.Size = New System.Drawing.Size(551, 270)
        Me.AssignmentGrid.TabIndex = 4
        '
        'KeyColumn
        '
        Me.KeyColumn.FillWeight = 34.0!
        Me.KeyColumn.HeaderText = "キー"
        Me.KeyColumn.Name = "KeyColumn"
        Me.KeyColumn.ReadOnly = True
        Me.KeyColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'CommandColumn
        '
        Me.CommandColumn.FillWeight = 66.0!
        Me.CommandColumn.HeaderText = "コマンド"
        Me.CommandColumn.Name = "CommandColumn"
        Me.CommandColumn.ReadOnly = True
        Me.CommandColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'RemoveButton
        '
        Me.RemoveButton.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.RemoveButton.AutoSize = True
        Me.RemoveButton.Location = New System.Drawing.Point(3, 429)
        Me.RemoveButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.RemoveButton.Size = New System.Drawing.Size(110, 34)
        Me.RemoveButton.TabIndex = 5
        Me.RemoveButton.Text = "登録を解除"
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoEllipsis = True
        Me.DescriptionLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DescriptionLabel.Location = New System.Drawing.Point(3, 514)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(970, 58)
        Me.DescriptionLabel.TabIndex = 2
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLabel
        '
        Me.StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLabel.Location = New System.Drawing.Point(3, 572)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(970, 48)
        Me.StatusLabel.TabIndex = 3
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BottomPanel
        '
        Me.BottomPanel.Controls.Add(Me.ResetButton)
        Me.BottomPanel.Controls.Add(Me.ImportButton)
        Me.BottomPanel.Controls.Add(Me.ExportButton)
        Me.BottomPanel.Controls.Add(Me.OKButton)
        Me.BottomPanel.Controls.Add(Me.CancelActionButton)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BottomPanel.Location = New System.Drawing.Point(3, 623)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(970, 40)
        Me.BottomPanel.TabIndex = 4
        Me.BottomPanel.WrapContents = False
        '
        'ResetButton
        '
        Me.ResetButton.AutoSize = True
        Me.ResetButton.Location = New System.Drawing.Point(3, 3)
        Me.ResetButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.ResetButton.Name = "ResetButton"
        Me.ResetButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.ResetButton.Size = New System.Drawing.Size(116, 34)
        Me.ResetButton.TabIndex = 0
        Me.ResetButton.Text = "初期設定に戻す"
        Me.ResetButton.UseVisualStyleBackColor = True
        '
        'ImportButton
        '
        Me.ImportButton.AutoSize = True
        Me.ImportButton.Location = New System.Drawing.Point(125, 3)
        Me.ImportButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.ImportButton.Name = "ImportButton"
        Me.ImportButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.ImportButton.Size = New System.Drawing.Size(110, 34)
        Me.ImportButton.TabIndex = 1
        Me.ImportButton.Text = "読み込み…"
        Me.ImportButton.UseVisualStyleBackColor = True
        '
        'ExportButton
        '
        Me.ExportButton.AutoSize = True
        Me.ExportButton.Location = New System.Drawing.Point(241, 3)
        Me.ExportButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.ExportButton.Name = "ExportButton"
        Me.ExportButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.ExportButton.Size = New System.Drawing.Size(110, 34)
        Me.ExportButton.TabIndex = 2
        Me.ExportButton.Text = "書き出し…"
        Me.ExportButton.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.AutoSize = True
        Me.OKButton.Location = New System.Drawing.Point(357, 3)
        Me.OKButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.OKButton.Size = New System.Drawing.Size(110, 34)
        Me.OKButton.TabIndex = 3
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelActionButton
        '
        Me.CancelActionButton.AutoSize = True
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(473, 3)
        Me.CancelActionButton.MinimumSize = New System.Drawing.Size(110, 34)
        Me.CancelActionButton.Name = "CancelActionButton"
        Me.CancelActionButton.Padding = New System.Windows.Forms.Padding(10, 3, 10, 3)
        Me.CancelActionButton.Size = New System.Drawing.Size(110, 34)
        Me.CancelActionButton.TabIndex = 4
        Me.CancelActionButton.Text = "キャンセル"
        Me.CancelActionButton.UseVisualStyleBackColor = True
        '
        'ShortcutSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(1000, 690)
        Me.Controls.Add(Me.RootLayout)
        Me.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(960, 650)
        Me.Name = "ShortcutSettingsForm"
        Me.Padding = New System.Windows.Forms.Padding(12)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ショートカット登録"
        Me.RootLayout.ResumeLayout(False)
        Me.BodyLayout.ResumeLayout(False)
        Me.CommandLayout.ResumeLayout(False)
        Me.CommandLayout.PerformLayout()
        Me.AssignmentLayout.ResumeLayout(False)
        Me.AssignmentLayout.PerformLayout()
        Me.KeyPanel.ResumeLayout(False)
        Me.KeyPanel.PerformLayout()
        Me.ActionPanel.ResumeLayout(False)
        Me.ActionPanel.PerformLayout()
        CType(Me.AssignmentGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BottomPanel.ResumeLayout(False)
        Me.BottomPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RootLayout As TableLayoutPanel
    Friend WithEvents BodyLayout As TableLayoutPanel
    Friend WithEvents CommandLayout As TableLayoutPanel
    Friend WithEvents AssignmentLayout As TableLayoutPanel
    Friend WithEvents HintLabel As Label
    Friend WithEvents SearchLabel As Label
    Friend WithEvents SearchBox As TextBox
    Friend WithEvents CommandsLabel As Label
    Friend WithEvents CommandTree As TreeView
    Friend WithEvents AssignmentsLabel As Label
    Friend WithEvents KeyPanel As FlowLayoutPanel
    Friend WithEvents KeyBox As ComboBox
    Friend WithEvents CtrlBox As CheckBox
    Friend WithEvents ShiftBox As CheckBox
    Friend WithEvents AltBox As CheckBox
    Friend WithEvents ActionPanel As FlowLayoutPanel
    Friend WithEvents CaptureButton As Button
    Friend WithEvents AssignButton As Button
    Friend WithEvents CurrentLabel As Label
    Friend WithEvents AssignmentGrid As DataGridView
    Friend WithEvents RemoveButton As Button
    Friend WithEvents DescriptionLabel As Label
    Friend WithEvents StatusLabel As Label
    Friend WithEvents BottomPanel As FlowLayoutPanel
    Friend WithEvents ResetButton As Button
    Friend WithEvents ImportButton As Button
    Friend WithEvents ExportButton As Button
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelActionButton As Button
    Friend WithEvents KeyColumn As DataGridViewTextBoxColumn
    Friend WithEvents CommandColumn As DataGridViewTextBoxColumn
End Class
