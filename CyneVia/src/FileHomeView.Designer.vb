<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FileHomeView
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FileHomeView))
        SplitContainerHome = New SplitContainer()
        RecentFilesPanel = New Panel()
        RecentFilesFlow = New FlowLayoutPanel()
        RecentFilesTitle = New Label()
        FileDetailsPanel = New Panel()
        OpenFolderButton = New Button()
        OpenFileButton = New Button()
        UpdatedValueLabel = New Label()
        UpdatedCaptionLabel = New Label()
        TypeValueLabel = New Label()
        TypeCaptionLabel = New Label()
        PathValueLabel = New Label()
        FileNameValueLabel = New Label()
        DetailsPreview = New PictureBox()
        FileDetailsTitle = New Label()
        CType(SplitContainerHome, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainerHome.Panel1.SuspendLayout()
        SplitContainerHome.Panel2.SuspendLayout()
        SplitContainerHome.SuspendLayout()
        RecentFilesPanel.SuspendLayout()
        FileDetailsPanel.SuspendLayout()
        CType(DetailsPreview, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' SplitContainerHome
        ' 
        SplitContainerHome.BackColor = Color.White
        SplitContainerHome.Dock = DockStyle.Fill
        SplitContainerHome.Location = New Point(0, 0)
        SplitContainerHome.Name = "SplitContainerHome"
        ' 
        ' SplitContainerHome.Panel1
        ' 
        SplitContainerHome.Panel1.BackColor = Color.FromArgb(CByte(22), CByte(75), CByte(139))
        SplitContainerHome.Panel1.Controls.Add(RecentFilesPanel)
        SplitContainerHome.Panel1MinSize = 500
        ' 
        ' SplitContainerHome.Panel2
        ' 
        SplitContainerHome.Panel2.BackColor = Color.FromArgb(CByte(22), CByte(75), CByte(139))
        SplitContainerHome.Panel2.Controls.Add(FileDetailsPanel)
        SplitContainerHome.Panel2MinSize = 280
        SplitContainerHome.FixedPanel = FixedPanel.Panel2
        SplitContainerHome.Size = New Size(1200, 700)
        SplitContainerHome.SplitterDistance = 790
        SplitContainerHome.SplitterWidth = 2
        SplitContainerHome.TabIndex = 0
        ' 
        ' RecentFilesPanel
        ' 
        RecentFilesPanel.Controls.Add(RecentFilesFlow)
        RecentFilesPanel.Controls.Add(RecentFilesTitle)
        RecentFilesPanel.Dock = DockStyle.Fill
        RecentFilesPanel.Location = New Point(0, 0)
        RecentFilesPanel.Name = "RecentFilesPanel"
        RecentFilesPanel.Padding = New Padding(22, 18, 18, 18)
        RecentFilesPanel.Size = New Size(790, 700)
        RecentFilesPanel.TabIndex = 0
        ' 
        ' RecentFilesFlow
        ' 
        RecentFilesFlow.AutoScroll = False
        RecentFilesFlow.BackColor = Color.FromArgb(CByte(22), CByte(75), CByte(139))
        RecentFilesFlow.Dock = DockStyle.Fill
        RecentFilesFlow.Location = New Point(22, 59)
        RecentFilesFlow.Name = "RecentFilesFlow"
        RecentFilesFlow.Padding = New Padding(0, 8, 0, 0)
        RecentFilesFlow.Size = New Size(750, 623)
        RecentFilesFlow.TabIndex = 1
        RecentFilesFlow.WrapContents = True
        ' 
        ' RecentFilesTitle
        ' 
        RecentFilesTitle.Dock = DockStyle.Top
        RecentFilesTitle.Font = New Font("Yu Gothic UI", 13.5F, FontStyle.Regular, GraphicsUnit.Point)
        RecentFilesTitle.ForeColor = Color.White
        RecentFilesTitle.Location = New Point(22, 18)
        RecentFilesTitle.Name = "RecentFilesTitle"
        RecentFilesTitle.Size = New Size(750, 41)
        RecentFilesTitle.TabIndex = 0
        RecentFilesTitle.Text = resources.GetString("RecentFilesTitle.Text")
        RecentFilesTitle.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' FileDetailsPanel
        ' 
        FileDetailsPanel.Controls.Add(OpenFolderButton)
        FileDetailsPanel.Controls.Add(OpenFileButton)
        FileDetailsPanel.Controls.Add(UpdatedValueLabel)
        FileDetailsPanel.Controls.Add(UpdatedCaptionLabel)
        FileDetailsPanel.Controls.Add(TypeValueLabel)
        FileDetailsPanel.Controls.Add(TypeCaptionLabel)
        FileDetailsPanel.Controls.Add(PathValueLabel)
        FileDetailsPanel.Controls.Add(FileNameValueLabel)
        FileDetailsPanel.Controls.Add(DetailsPreview)
        FileDetailsPanel.Controls.Add(FileDetailsTitle)
        FileDetailsPanel.Dock = DockStyle.Fill
        FileDetailsPanel.Location = New Point(0, 0)
        FileDetailsPanel.Name = "FileDetailsPanel"
        FileDetailsPanel.Padding = New Padding(22, 18, 22, 18)
        FileDetailsPanel.Size = New Size(408, 700)
        FileDetailsPanel.TabIndex = 0
        ' 
        ' OpenFolderButton
        ' 
        OpenFolderButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        OpenFolderButton.BackColor = Color.FromArgb(CByte(31), CByte(102), CByte(139))
        OpenFolderButton.Enabled = False
        OpenFolderButton.FlatAppearance.BorderColor = Color.White
        OpenFolderButton.FlatStyle = FlatStyle.Flat
        OpenFolderButton.Font = New Font("Yu Gothic UI", 10.5F)
        OpenFolderButton.ForeColor = Color.White
        OpenFolderButton.Location = New Point(22, 631)
        OpenFolderButton.Name = "OpenFolderButton"
        OpenFolderButton.Size = New Size(364, 42)
        OpenFolderButton.TabIndex = 9
        OpenFolderButton.Text = resources.GetString("OpenFolderButton.Text")
        OpenFolderButton.UseVisualStyleBackColor = False
        ' 
        ' OpenFileButton
        ' 
        OpenFileButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        OpenFileButton.BackColor = Color.White
        OpenFileButton.Enabled = False
        OpenFileButton.FlatStyle = FlatStyle.Flat
        OpenFileButton.Font = New Font("Yu Gothic UI", 10.5F)
        OpenFileButton.ForeColor = Color.FromArgb(CByte(22), CByte(75), CByte(139))
        OpenFileButton.Location = New Point(22, 579)
        OpenFileButton.Name = "OpenFileButton"
        OpenFileButton.Size = New Size(364, 42)
        OpenFileButton.TabIndex = 8
        OpenFileButton.Text = resources.GetString("OpenFileButton.Text")
        OpenFileButton.UseVisualStyleBackColor = False
        ' 
        ' UpdatedValueLabel
        ' 
        UpdatedValueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UpdatedValueLabel.AutoEllipsis = True
        UpdatedValueLabel.Font = New Font("Yu Gothic UI", 10.5F)
        UpdatedValueLabel.ForeColor = Color.White
        UpdatedValueLabel.Location = New Point(22, 491)
        UpdatedValueLabel.Name = "UpdatedValueLabel"
        UpdatedValueLabel.Size = New Size(364, 28)
        UpdatedValueLabel.TabIndex = 7
        UpdatedValueLabel.Text = "－"
        ' 
        ' UpdatedCaptionLabel
        ' 
        UpdatedCaptionLabel.AutoSize = True
        UpdatedCaptionLabel.Font = New Font("Yu Gothic UI", 9F)
        UpdatedCaptionLabel.ForeColor = Color.LightSteelBlue
        UpdatedCaptionLabel.Location = New Point(22, 466)
        UpdatedCaptionLabel.Name = "UpdatedCaptionLabel"
        UpdatedCaptionLabel.Size = New Size(56, 20)
        UpdatedCaptionLabel.TabIndex = 6
        UpdatedCaptionLabel.Text = resources.GetString("UpdatedCaptionLabel.Text")
        ' 
        ' TypeValueLabel
        ' 
        TypeValueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TypeValueLabel.AutoEllipsis = True
        TypeValueLabel.Font = New Font("Yu Gothic UI", 10.5F)
        TypeValueLabel.ForeColor = Color.White
        TypeValueLabel.Location = New Point(22, 427)
        TypeValueLabel.Name = "TypeValueLabel"
        TypeValueLabel.Size = New Size(364, 28)
        TypeValueLabel.TabIndex = 5
        TypeValueLabel.Text = "－"
        ' 
        ' TypeCaptionLabel
        ' 
        TypeCaptionLabel.AutoSize = True
        TypeCaptionLabel.Font = New Font("Yu Gothic UI", 9F)
        TypeCaptionLabel.ForeColor = Color.LightSteelBlue
        TypeCaptionLabel.Location = New Point(22, 402)
        TypeCaptionLabel.Name = "TypeCaptionLabel"
        TypeCaptionLabel.Size = New Size(32, 20)
        TypeCaptionLabel.TabIndex = 4
        TypeCaptionLabel.Text = resources.GetString("TypeCaptionLabel.Text")
        ' 
        ' PathValueLabel
        ' 
        PathValueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        PathValueLabel.AutoEllipsis = True
        PathValueLabel.Font = New Font("Yu Gothic UI", 9F)
        PathValueLabel.ForeColor = Color.LightSteelBlue
        PathValueLabel.Location = New Point(22, 349)
        PathValueLabel.Name = "PathValueLabel"
        PathValueLabel.Size = New Size(364, 44)
        PathValueLabel.TabIndex = 3
        PathValueLabel.Text = resources.GetString("PathValueLabel.Text")
        ' 
        ' FileNameValueLabel
        ' 
        FileNameValueLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FileNameValueLabel.AutoEllipsis = True
        FileNameValueLabel.Font = New Font("Yu Gothic UI", 12F, FontStyle.Bold)
        FileNameValueLabel.ForeColor = Color.White
        FileNameValueLabel.Location = New Point(22, 311)
        FileNameValueLabel.Name = "FileNameValueLabel"
        FileNameValueLabel.Size = New Size(364, 34)
        FileNameValueLabel.TabIndex = 2
        FileNameValueLabel.Text = resources.GetString("FileNameValueLabel.Text")
        ' 
        ' DetailsPreview
        ' 
        DetailsPreview.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        DetailsPreview.BackColor = Color.FromArgb(CByte(31), CByte(102), CByte(139))
        DetailsPreview.BorderStyle = BorderStyle.FixedSingle
        DetailsPreview.Location = New Point(22, 63)
        DetailsPreview.Name = "DetailsPreview"
        DetailsPreview.Size = New Size(364, 230)
        DetailsPreview.SizeMode = PictureBoxSizeMode.Zoom
        DetailsPreview.TabIndex = 1
        DetailsPreview.TabStop = False
        ' 
        ' FileDetailsTitle
        ' 
        FileDetailsTitle.Dock = DockStyle.Top
        FileDetailsTitle.Font = New Font("Yu Gothic UI", 13.5F)
        FileDetailsTitle.ForeColor = Color.White
        FileDetailsTitle.Location = New Point(22, 18)
        FileDetailsTitle.Name = "FileDetailsTitle"
        FileDetailsTitle.Size = New Size(364, 41)
        FileDetailsTitle.TabIndex = 0
        FileDetailsTitle.Text = resources.GetString("FileDetailsTitle.Text")
        FileDetailsTitle.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' FileHomeView
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(22), CByte(75), CByte(139))
        Controls.Add(SplitContainerHome)
        Name = "FileHomeView"
        Size = New Size(1200, 700)
        SplitContainerHome.Panel1.ResumeLayout(False)
        SplitContainerHome.Panel2.ResumeLayout(False)
        CType(SplitContainerHome, ComponentModel.ISupportInitialize).EndInit()
        SplitContainerHome.ResumeLayout(False)
        RecentFilesPanel.ResumeLayout(False)
        FileDetailsPanel.ResumeLayout(False)
        FileDetailsPanel.PerformLayout()
        CType(DetailsPreview, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents SplitContainerHome As SplitContainer
    Friend WithEvents RecentFilesPanel As Panel
    Friend WithEvents RecentFilesFlow As FlowLayoutPanel
    Friend WithEvents RecentFilesTitle As Label
    Friend WithEvents FileDetailsPanel As Panel
    Friend WithEvents OpenFolderButton As Button
    Friend WithEvents OpenFileButton As Button
    Friend WithEvents UpdatedValueLabel As Label
    Friend WithEvents UpdatedCaptionLabel As Label
    Friend WithEvents TypeValueLabel As Label
    Friend WithEvents TypeCaptionLabel As Label
    Friend WithEvents PathValueLabel As Label
    Friend WithEvents FileNameValueLabel As Label
    Friend WithEvents DetailsPreview As PictureBox
    Friend WithEvents FileDetailsTitle As Label

End Class
