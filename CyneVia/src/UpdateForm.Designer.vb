<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateForm))
        VersionLabel = New Label()
        StatusLabel = New Label()
        DownloadProgress = New ProgressBar()
        NotesBox = New TextBox()
        CheckButton = New Button()
        ApplyButton = New Button()
        LaterButton = New Button()
        SuspendLayout()
        ' 
        ' VersionLabel
        ' 
        VersionLabel.AutoSize = True
        VersionLabel.Location = New Point(20, 18)
        VersionLabel.Name = "VersionLabel"
        VersionLabel.Size = New Size(85, 15)
        VersionLabel.TabIndex = 0
        VersionLabel.Text = resources.GetString("VersionLabel.Text")
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        StatusLabel.Location = New Point(20, 48)
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(600, 68)
        StatusLabel.TabIndex = 1
        ' 
        ' DownloadProgress
        ' 
        DownloadProgress.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        DownloadProgress.Location = New Point(20, 124)
        DownloadProgress.Name = "DownloadProgress"
        DownloadProgress.Size = New Size(600, 18)
        DownloadProgress.TabIndex = 2
        ' 
        ' NotesBox
        ' 
        NotesBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        NotesBox.Location = New Point(20, 158)
        NotesBox.Multiline = True
        NotesBox.Name = "NotesBox"
        NotesBox.ReadOnly = True
        NotesBox.ScrollBars = ScrollBars.Vertical
        NotesBox.Size = New Size(600, 176)
        NotesBox.TabIndex = 3
        ' 
        ' CheckButton
        ' 
        CheckButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CheckButton.FlatStyle = FlatStyle.Flat
        CheckButton.Location = New Point(20, 352)
        CheckButton.Name = "CheckButton"
        CheckButton.Size = New Size(172, 34)
        CheckButton.TabIndex = 4
        CheckButton.Text = resources.GetString("CheckButton.Text")
        ' 
        ' ApplyButton
        ' 
        ApplyButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ApplyButton.Enabled = False
        ApplyButton.FlatStyle = FlatStyle.Flat
        ApplyButton.Location = New Point(239, 352)
        ApplyButton.Name = "ApplyButton"
        ApplyButton.Size = New Size(216, 34)
        ApplyButton.TabIndex = 5
        ApplyButton.Text = resources.GetString("ApplyButton.Text")
        ' 
        ' LaterButton
        ' 
        LaterButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        LaterButton.FlatStyle = FlatStyle.Flat
        LaterButton.Location = New Point(496, 352)
        LaterButton.Name = "LaterButton"
        LaterButton.Size = New Size(124, 34)
        LaterButton.TabIndex = 6
        LaterButton.Text = resources.GetString("LaterButton.Text")
        ' 
        ' UpdateForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(640, 406)
        Controls.Add(VersionLabel)
        Controls.Add(StatusLabel)
        Controls.Add(DownloadProgress)
        Controls.Add(NotesBox)
        Controls.Add(CheckButton)
        Controls.Add(ApplyButton)
        Controls.Add(LaterButton)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New Size(656, 445)
        Name = "UpdateForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = resources.GetString("$this.Text")
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents VersionLabel As Label
    Friend WithEvents StatusLabel As Label
    Friend WithEvents DownloadProgress As ProgressBar
    Friend WithEvents NotesBox As TextBox
    Friend WithEvents CheckButton As Button
    Friend WithEvents ApplyButton As Button
    Friend WithEvents LaterButton As Button
End Class
