<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilePrintView
    Inherits System.Windows.Forms.UserControl

    'Control は、コンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FilePrintView))
        Me.PrintSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SettingsPanel = New System.Windows.Forms.Panel()
        Me.SettingsTable = New System.Windows.Forms.TableLayoutPanel()
        Me.OutputViewLabel = New System.Windows.Forms.Label()
        Me.OutputViewComboBox = New System.Windows.Forms.ComboBox()
        Me.PrintScaleLabel = New System.Windows.Forms.Label()
        Me.PrintScaleComboBox = New System.Windows.Forms.ComboBox()
        Me.PageSizeLabel = New System.Windows.Forms.Label()
        Me.PageSizeComboBox = New System.Windows.Forms.ComboBox()
        Me.PrinterLabel = New System.Windows.Forms.Label()
        Me.PrinterComboBox = New System.Windows.Forms.ComboBox()
        Me.PrinterSettingsButton = New System.Windows.Forms.Button()
        Me.OutputModeLabel = New System.Windows.Forms.Label()
        Me.OutputModeComboBox = New System.Windows.Forms.ComboBox()
        Me.ColorOutputLabel = New System.Windows.Forms.Label()
        Me.ColorOutputComboBox = New System.Windows.Forms.ComboBox()
        Me.GdiShadingCheckBox = New System.Windows.Forms.CheckBox()
        Me.GdiBitmapCheckBox = New System.Windows.Forms.CheckBox()
        Me.UseDisplayOrderCheckBox = New System.Windows.Forms.CheckBox()
        Me.PreviewRefreshButton = New System.Windows.Forms.Button()
        Me.PrintButton = New System.Windows.Forms.Button()
        Me.SettingsStatusLabel = New System.Windows.Forms.Label()
        Me.PreviewPanel = New System.Windows.Forms.Panel()
        Me.PreviewHostPanel = New System.Windows.Forms.Panel()
        Me.PreviewPictureBox = New DraggablePrintPreviewBox()
        Me.PreviewStatusLabel = New System.Windows.Forms.Label()
        Me.PreviewTitleLabel = New System.Windows.Forms.Label()
        CType(Me.PrintSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PrintSplitContainer.Panel1.SuspendLayout()
        Me.PrintSplitContainer.Panel2.SuspendLayout()
        Me.PrintSplitContainer.SuspendLayout()
        Me.SettingsPanel.SuspendLayout()
        Me.SettingsTable.SuspendLayout()
        Me.PreviewPanel.SuspendLayout()
        Me.PreviewHostPanel.SuspendLayout()
        CType(Me.PreviewPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PrintSplitContainer
        '
        Me.PrintSplitContainer.BackColor = System.Drawing.Color.White
        Me.PrintSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintSplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.PrintSplitContainer.IsSplitterFixed = True
        Me.PrintSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.PrintSplitContainer.Name = "PrintSplitContainer"
        '
        'PrintSplitContainer.Panel1
        '
        Me.PrintSplitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.PrintSplitContainer.Panel1.Controls.Add(Me.SettingsPanel)
        Me.PrintSplitContainer.Panel1MinSize = 285
        '
        'PrintSplitContainer.Panel2
        '
        Me.PrintSplitContainer.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.PrintSplitContainer.Panel2.Controls.Add(Me.PreviewPanel)
        Me.PrintSplitContainer.Panel2MinSize = 360
        Me.PrintSplitContainer.Size = New System.Drawing.Size(1200, 700)
        Me.PrintSplitContainer.SplitterDistance = 310
        Me.PrintSplitContainer.SplitterWidth = 2
        Me.PrintSplitContainer.TabIndex = 0
        '
        'SettingsPanel
        '
        Me.SettingsPanel.AutoScroll = True
        Me.SettingsPanel.Controls.Add(Me.SettingsTable)
        Me.SettingsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsPanel.Location = New System.Drawing.Point(0, 0)
        Me.SettingsPanel.Name = "SettingsPanel"
        Me.SettingsPanel.Padding = New System.Windows.Forms.Padding(20, 16, 18, 16)
        Me.SettingsPanel.Size = New System.Drawing.Size(310, 700)
        Me.SettingsPanel.TabIndex = 0
        '
        'SettingsTable
        '
        Me.SettingsTable.AutoSize = True
        Me.SettingsTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.SettingsTable.ColumnCount = 1
        Me.SettingsTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SettingsTable.Controls.Add(Me.OutputViewLabel, 0, 0)
        Me.SettingsTable.Controls.Add(Me.OutputViewComboBox, 0, 1)
        Me.SettingsTable.Controls.Add(Me.PrintScaleLabel, 0, 2)
        Me.SettingsTable.Controls.Add(Me.PrintScaleComboBox, 0, 3)
        Me.SettingsTable.Controls.Add(Me.PageSizeLabel, 0, 4)
        Me.SettingsTable.Controls.Add(Me.PageSizeComboBox, 0, 5)
        Me.SettingsTable.Controls.Add(Me.PrinterLabel, 0, 6)
        Me.SettingsTable.Controls.Add(Me.PrinterComboBox, 0, 7)
        Me.SettingsTable.Controls.Add(Me.PrinterSettingsButton, 0, 8)
        Me.SettingsTable.Controls.Add(Me.OutputModeLabel, 0, 9)
        Me.SettingsTable.Controls.Add(Me.OutputModeComboBox, 0, 10)
        Me.SettingsTable.Controls.Add(Me.ColorOutputLabel, 0, 11)
        Me.SettingsTable.Controls.Add(Me.ColorOutputComboBox, 0, 12)
        Me.SettingsTable.Controls.Add(Me.GdiShadingCheckBox, 0, 13)
        Me.SettingsTable.Controls.Add(Me.GdiBitmapCheckBox, 0, 14)
        Me.SettingsTable.Controls.Add(Me.UseDisplayOrderCheckBox, 0, 15)
        Me.SettingsTable.Controls.Add(Me.PreviewRefreshButton, 0, 16)
        Me.SettingsTable.Controls.Add(Me.PrintButton, 0, 17)
        Me.SettingsTable.Controls.Add(Me.SettingsStatusLabel, 0, 18)
        Me.SettingsTable.Dock = System.Windows.Forms.DockStyle.Top
        Me.SettingsTable.Location = New System.Drawing.Point(20, 16)
        Me.SettingsTable.Name = "SettingsTable"
        Me.SettingsTable.RowCount = 19
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SettingsTable.Size = New System.Drawing.Size(272, 610)
        Me.SettingsTable.TabIndex = 0
        '
        'OutputViewLabel
        '
        Me.OutputViewLabel.AutoSize = True
        Me.OutputViewLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.OutputViewLabel.ForeColor = System.Drawing.Color.White
        Me.OutputViewLabel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.OutputViewLabel.Name = "OutputViewLabel"
        Me.OutputViewLabel.Size = New System.Drawing.Size(83, 28)
        Me.OutputViewLabel.TabIndex = 0
        Me.OutputViewLabel.Text = resources.GetString("OutputViewLabel.Text")
        '
        'OutputViewComboBox
        '
        Me.OutputViewComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.OutputViewComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OutputViewComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.OutputViewComboBox.FormattingEnabled = True
        Me.OutputViewComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 20)
        Me.OutputViewComboBox.Name = "OutputViewComboBox"
        Me.OutputViewComboBox.Size = New System.Drawing.Size(272, 31)
        Me.OutputViewComboBox.TabIndex = 1
        '
        'PrintScaleLabel
        '
        Me.PrintScaleLabel.AutoSize = True
        Me.PrintScaleLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.PrintScaleLabel.ForeColor = System.Drawing.Color.White
        Me.PrintScaleLabel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.PrintScaleLabel.Name = "PrintScaleLabel"
        Me.PrintScaleLabel.Size = New System.Drawing.Size(83, 28)
        Me.PrintScaleLabel.TabIndex = 2
        Me.PrintScaleLabel.Text = resources.GetString("PrintScaleLabel.Text")
        '
        'PrintScaleComboBox
        '
        Me.PrintScaleComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.PrintScaleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.PrintScaleComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.PrintScaleComboBox.FormattingEnabled = True
        Me.PrintScaleComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 20)
        Me.PrintScaleComboBox.Name = "PrintScaleComboBox"
        Me.PrintScaleComboBox.Size = New System.Drawing.Size(272, 31)
        Me.PrintScaleComboBox.TabIndex = 3
        '
        'PageSizeLabel
        '
        Me.PageSizeLabel.AutoSize = True
        Me.PageSizeLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.PageSizeLabel.ForeColor = System.Drawing.Color.White
        Me.PageSizeLabel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.PageSizeLabel.Name = "PageSizeLabel"
        Me.PageSizeLabel.Size = New System.Drawing.Size(83, 28)
        Me.PageSizeLabel.TabIndex = 4
        Me.PageSizeLabel.Text = resources.GetString("PageSizeLabel.Text")
        '
        'PageSizeComboBox
        '
        Me.PageSizeComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.PageSizeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PageSizeComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.PageSizeComboBox.FormattingEnabled = True
        Me.PageSizeComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 20)
        Me.PageSizeComboBox.Name = "PageSizeComboBox"
        Me.PageSizeComboBox.Size = New System.Drawing.Size(272, 31)
        Me.PageSizeComboBox.TabIndex = 5
        '
        'PrinterLabel
        '
        Me.PrinterLabel.AutoSize = True
        Me.PrinterLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.PrinterLabel.ForeColor = System.Drawing.Color.White
        Me.PrinterLabel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.PrinterLabel.Name = "PrinterLabel"
        Me.PrinterLabel.Size = New System.Drawing.Size(100, 28)
        Me.PrinterLabel.TabIndex = 6
        Me.PrinterLabel.Text = resources.GetString("PrinterLabel.Text")
        '
        'PrinterComboBox
        '
        Me.PrinterComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.PrinterComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PrinterComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.PrinterComboBox.FormattingEnabled = True
        Me.PrinterComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.PrinterComboBox.Name = "PrinterComboBox"
        Me.PrinterComboBox.Size = New System.Drawing.Size(272, 31)
        Me.PrinterComboBox.TabIndex = 7
        '
        'PrinterSettingsButton
        '
        Me.PrinterSettingsButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.PrinterSettingsButton.Dock = System.Windows.Forms.DockStyle.Top
        Me.PrinterSettingsButton.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.PrinterSettingsButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PrinterSettingsButton.Font = New System.Drawing.Font("Yu Gothic UI", 9.5!)
        Me.PrinterSettingsButton.ForeColor = System.Drawing.Color.White
        Me.PrinterSettingsButton.Margin = New System.Windows.Forms.Padding(0, 0, 0, 20)
        Me.PrinterSettingsButton.Name = "PrinterSettingsButton"
        Me.PrinterSettingsButton.Size = New System.Drawing.Size(272, 34)
        Me.PrinterSettingsButton.TabIndex = 8
        Me.PrinterSettingsButton.Text = resources.GetString("PrinterSettingsButton.Text")
        Me.PrinterSettingsButton.UseVisualStyleBackColor = False
        '
        'OutputModeLabel
        '
        Me.OutputModeLabel.AutoSize = True
        Me.OutputModeLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.OutputModeLabel.ForeColor = System.Drawing.Color.White
        Me.OutputModeLabel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 7)
        Me.OutputModeLabel.Name = "OutputModeLabel"
        Me.OutputModeLabel.Size = New System.Drawing.Size(83, 28)
        Me.OutputModeLabel.TabIndex = 9
        Me.OutputModeLabel.Text = resources.GetString("OutputModeLabel.Text")
        '
        'OutputModeComboBox
        '
        Me.OutputModeComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.OutputModeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OutputModeComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.OutputModeComboBox.FormattingEnabled = True
        Me.OutputModeComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.OutputModeComboBox.Name = "OutputModeComboBox"
        Me.OutputModeComboBox.Size = New System.Drawing.Size(272, 31)
        Me.OutputModeComboBox.TabIndex = 10
        '
        'ColorOutputLabel
        '
        Me.ColorOutputLabel.AutoSize = True
        Me.ColorOutputLabel.Font = New System.Drawing.Font("Yu Gothic UI", 12.0!)
        Me.ColorOutputLabel.ForeColor = System.Drawing.Color.White
        Me.ColorOutputLabel.Margin = New System.Windows.Forms.Padding(0, 8, 0, 7)
        Me.ColorOutputLabel.Name = "ColorOutputLabel"
        Me.ColorOutputLabel.Size = New System.Drawing.Size(83, 28)
        Me.ColorOutputLabel.TabIndex = 11
        Me.ColorOutputLabel.Text = resources.GetString("ColorOutputLabel.Text")
        '
        'ColorOutputComboBox
        '
        Me.ColorOutputComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.ColorOutputComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ColorOutputComboBox.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!)
        Me.ColorOutputComboBox.FormattingEnabled = True
        Me.ColorOutputComboBox.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.ColorOutputComboBox.Name = "ColorOutputComboBox"
        Me.ColorOutputComboBox.Size = New System.Drawing.Size(272, 31)
        Me.ColorOutputComboBox.TabIndex = 12
        '
        'GdiShadingCheckBox
        '
        Me.GdiShadingCheckBox.AutoSize = True
        Me.GdiShadingCheckBox.Font = New System.Drawing.Font("Yu Gothic UI", 9.5!)
        Me.GdiShadingCheckBox.ForeColor = System.Drawing.Color.White
        Me.GdiShadingCheckBox.Margin = New System.Windows.Forms.Padding(0, 2, 0, 4)
        Me.GdiShadingCheckBox.Name = "GdiShadingCheckBox"
        Me.GdiShadingCheckBox.Size = New System.Drawing.Size(142, 25)
        Me.GdiShadingCheckBox.TabIndex = 13
        Me.GdiShadingCheckBox.Text = resources.GetString("GdiShadingCheckBox.Text")
        Me.GdiShadingCheckBox.UseVisualStyleBackColor = True
        '
        'GdiBitmapCheckBox
        '
        Me.GdiBitmapCheckBox.AutoSize = True
        Me.GdiBitmapCheckBox.Font = New System.Drawing.Font("Yu Gothic UI", 9.5!)
        Me.GdiBitmapCheckBox.ForeColor = System.Drawing.Color.White
        Me.GdiBitmapCheckBox.Margin = New System.Windows.Forms.Padding(0, 2, 0, 4)
        Me.GdiBitmapCheckBox.Name = "GdiBitmapCheckBox"
        Me.GdiBitmapCheckBox.Size = New System.Drawing.Size(157, 25)
        Me.GdiBitmapCheckBox.TabIndex = 14
        Me.GdiBitmapCheckBox.Text = resources.GetString("GdiBitmapCheckBox.Text")
        Me.GdiBitmapCheckBox.UseVisualStyleBackColor = True
        '
        'UseDisplayOrderCheckBox
        '
        Me.UseDisplayOrderCheckBox.AutoSize = True
        Me.UseDisplayOrderCheckBox.Font = New System.Drawing.Font("Yu Gothic UI", 9.5!)
        Me.UseDisplayOrderCheckBox.ForeColor = System.Drawing.Color.White
        Me.UseDisplayOrderCheckBox.Margin = New System.Windows.Forms.Padding(0, 2, 0, 16)
        Me.UseDisplayOrderCheckBox.Name = "UseDisplayOrderCheckBox"
        Me.UseDisplayOrderCheckBox.Size = New System.Drawing.Size(117, 25)
        Me.UseDisplayOrderCheckBox.TabIndex = 15
        Me.UseDisplayOrderCheckBox.Text = resources.GetString("UseDisplayOrderCheckBox.Text")
        Me.UseDisplayOrderCheckBox.UseVisualStyleBackColor = True
        '
        'PreviewRefreshButton
        '
        Me.PreviewRefreshButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.PreviewRefreshButton.Dock = System.Windows.Forms.DockStyle.Top
        Me.PreviewRefreshButton.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.PreviewRefreshButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PreviewRefreshButton.Font = New System.Drawing.Font("Yu Gothic UI", 10.0!)
        Me.PreviewRefreshButton.ForeColor = System.Drawing.Color.White
        Me.PreviewRefreshButton.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.PreviewRefreshButton.Name = "PreviewRefreshButton"
        Me.PreviewRefreshButton.Size = New System.Drawing.Size(272, 38)
        Me.PreviewRefreshButton.TabIndex = 16
        Me.PreviewRefreshButton.Text = resources.GetString("PreviewRefreshButton.Text")
        Me.PreviewRefreshButton.UseVisualStyleBackColor = False
        '
        'PrintButton
        '
        Me.PrintButton.BackColor = System.Drawing.Color.White
        Me.PrintButton.Dock = System.Windows.Forms.DockStyle.Top
        Me.PrintButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PrintButton.Font = New System.Drawing.Font("Yu Gothic UI", 10.5!, System.Drawing.FontStyle.Bold)
        Me.PrintButton.ForeColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.PrintButton.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.PrintButton.Name = "PrintButton"
        Me.PrintButton.Size = New System.Drawing.Size(272, 42)
        Me.PrintButton.TabIndex = 17
        Me.PrintButton.Text = resources.GetString("PrintButton.Text")
        Me.PrintButton.UseVisualStyleBackColor = False
        '
        'SettingsStatusLabel
        '
        Me.SettingsStatusLabel.AutoSize = True
        Me.SettingsStatusLabel.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        Me.SettingsStatusLabel.ForeColor = System.Drawing.Color.LightSteelBlue
        Me.SettingsStatusLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.SettingsStatusLabel.MaximumSize = New System.Drawing.Size(270, 0)
        Me.SettingsStatusLabel.Name = "SettingsStatusLabel"
        Me.SettingsStatusLabel.Size = New System.Drawing.Size(0, 20)
        Me.SettingsStatusLabel.TabIndex = 18
        '
        'PreviewPanel
        '
        Me.PreviewPanel.Controls.Add(Me.PreviewHostPanel)
        Me.PreviewPanel.Controls.Add(Me.PreviewTitleLabel)
        Me.PreviewPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PreviewPanel.Location = New System.Drawing.Point(0, 0)
        Me.PreviewPanel.Name = "PreviewPanel"
        Me.PreviewPanel.Padding = New System.Windows.Forms.Padding(20, 16, 20, 20)
        Me.PreviewPanel.Size = New System.Drawing.Size(888, 700)
        Me.PreviewPanel.TabIndex = 0
        '
        'PreviewHostPanel
        '
        Me.PreviewHostPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(16, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(111, Byte), Integer))
        Me.PreviewHostPanel.Controls.Add(Me.PreviewPictureBox)
        Me.PreviewHostPanel.Controls.Add(Me.PreviewStatusLabel)
        Me.PreviewHostPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PreviewHostPanel.Location = New System.Drawing.Point(20, 57)
        Me.PreviewHostPanel.Name = "PreviewHostPanel"
        Me.PreviewHostPanel.Padding = New System.Windows.Forms.Padding(34)
        Me.PreviewHostPanel.Size = New System.Drawing.Size(848, 623)
        Me.PreviewHostPanel.TabIndex = 1
        '
        'PreviewPictureBox
        '
        Me.PreviewPictureBox.BackColor = System.Drawing.Color.White
        Me.PreviewPictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PreviewPictureBox.Dock = System.Windows.Forms.DockStyle.None
        Me.PreviewPictureBox.Location = New System.Drawing.Point(34, 34)
        Me.PreviewPictureBox.Name = "PreviewPictureBox"
        Me.PreviewPictureBox.Size = New System.Drawing.Size(780, 555)
        Me.PreviewPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PreviewPictureBox.TabIndex = 0
        Me.PreviewPictureBox.TabStop = False
        '
        'PreviewStatusLabel
        '
        Me.PreviewStatusLabel.BackColor = System.Drawing.Color.White
        Me.PreviewStatusLabel.Dock = System.Windows.Forms.DockStyle.None
        Me.PreviewStatusLabel.Font = New System.Drawing.Font("Yu Gothic UI", 11.0!)
        Me.PreviewStatusLabel.ForeColor = System.Drawing.Color.DimGray
        Me.PreviewStatusLabel.Location = New System.Drawing.Point(34, 34)
        Me.PreviewStatusLabel.Name = "PreviewStatusLabel"
        Me.PreviewStatusLabel.Size = New System.Drawing.Size(780, 555)
        Me.PreviewStatusLabel.TabIndex = 1
        Me.PreviewStatusLabel.Text = resources.GetString("PreviewStatusLabel.Text")
        Me.PreviewStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PreviewTitleLabel
        '
        Me.PreviewTitleLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.PreviewTitleLabel.Font = New System.Drawing.Font("Yu Gothic UI", 13.5!)
        Me.PreviewTitleLabel.ForeColor = System.Drawing.Color.White
        Me.PreviewTitleLabel.Location = New System.Drawing.Point(20, 16)
        Me.PreviewTitleLabel.Name = "PreviewTitleLabel"
        Me.PreviewTitleLabel.Size = New System.Drawing.Size(848, 41)
        Me.PreviewTitleLabel.TabIndex = 0
        Me.PreviewTitleLabel.Text = resources.GetString("PreviewTitleLabel.Text")
        Me.PreviewTitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FilePrintView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.Controls.Add(Me.PrintSplitContainer)
        Me.Name = "FilePrintView"
        Me.Size = New System.Drawing.Size(1200, 700)
        Me.PrintSplitContainer.Panel1.ResumeLayout(False)
        Me.PrintSplitContainer.Panel2.ResumeLayout(False)
        CType(Me.PrintSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PrintSplitContainer.ResumeLayout(False)
        Me.SettingsPanel.ResumeLayout(False)
        Me.SettingsPanel.PerformLayout()
        Me.SettingsTable.ResumeLayout(False)
        Me.SettingsTable.PerformLayout()
        Me.PreviewPanel.ResumeLayout(False)
        Me.PreviewHostPanel.ResumeLayout(False)
        CType(Me.PreviewPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PrintSplitContainer As SplitContainer
    Friend WithEvents SettingsPanel As Panel
    Friend WithEvents SettingsTable As TableLayoutPanel
    Friend WithEvents OutputViewLabel As Label
    Friend WithEvents OutputViewComboBox As ComboBox
    Friend WithEvents PrintScaleLabel As Label
    Friend WithEvents PrintScaleComboBox As ComboBox
    Friend WithEvents PageSizeLabel As Label
    Friend WithEvents PageSizeComboBox As ComboBox
    Friend WithEvents PrinterLabel As Label
    Friend WithEvents PrinterComboBox As ComboBox
    Friend WithEvents PrinterSettingsButton As Button
    Friend WithEvents OutputModeLabel As Label
    Friend WithEvents OutputModeComboBox As ComboBox
    Friend WithEvents ColorOutputLabel As Label
    Friend WithEvents ColorOutputComboBox As ComboBox
    Friend WithEvents GdiShadingCheckBox As CheckBox
    Friend WithEvents GdiBitmapCheckBox As CheckBox
    Friend WithEvents UseDisplayOrderCheckBox As CheckBox
    Friend WithEvents PreviewRefreshButton As Button
    Friend WithEvents PrintButton As Button
    Friend WithEvents SettingsStatusLabel As Label
    Friend WithEvents PreviewPanel As Panel
    Friend WithEvents PreviewHostPanel As Panel
    Friend WithEvents PreviewPictureBox As DraggablePrintPreviewBox
    Friend WithEvents PreviewStatusLabel As Label
    Friend WithEvents PreviewTitleLabel As Label
End Class
