Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisPrintForm
    Inherits Form

    Friend WithEvents PrintJob As PrintDocument
    Friend WithEvents PagePreview As PrintPreviewControl
    Friend WithEvents PageSettingsButton As Button
    Friend WithEvents PrintActionButton As Button
    Friend WithEvents CloseActionButton As Button
    Friend WithEvents StatusLabel As Label

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If PagePreview IsNot Nothing Then
                    PagePreview.Document = Nothing
                End If
                picture?.Dispose()
                picture = Nothing
                If components IsNot Nothing Then components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisPrintForm))
        PrintJob = New PrintDocument()
        PagePreview = New PrintPreviewControl()
        PageSettingsButton = New Button()
        PrintActionButton = New Button()
        CloseActionButton = New Button()
        StatusLabel = New Label()
        SuspendLayout()
        ' 
        ' PagePreview
        ' 
        PagePreview.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PagePreview.Location = New Point(12, 12)
        PagePreview.Name = "PagePreview"
        PagePreview.Size = New Size(976, 615)
        PagePreview.TabIndex = 0
        PagePreview.UseAntiAlias = True
        ' 
        ' PageSettingsButton
        ' 
        PageSettingsButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        PageSettingsButton.Location = New Point(620, 645)
        PageSettingsButton.Name = "PageSettingsButton"
        PageSettingsButton.Size = New Size(116, 34)
        PageSettingsButton.TabIndex = 2
        PageSettingsButton.Text = resources.GetString("PageSettingsButton.Text")
        ' 
        ' PrintActionButton
        ' 
        PrintActionButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        PrintActionButton.Location = New Point(746, 645)
        PrintActionButton.Name = "PrintActionButton"
        PrintActionButton.Size = New Size(116, 34)
        PrintActionButton.TabIndex = 3
        PrintActionButton.Text = resources.GetString("PrintActionButton.Text")
        ' 
        ' CloseActionButton
        ' 
        CloseActionButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CloseActionButton.Location = New Point(872, 645)
        CloseActionButton.Name = "CloseActionButton"
        CloseActionButton.Size = New Size(116, 34)
        CloseActionButton.TabIndex = 4
        CloseActionButton.Text = resources.GetString("CloseActionButton.Text")
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        StatusLabel.Location = New Point(12, 645)
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(588, 40)
        StatusLabel.TabIndex = 1
        ' 
        ' AnalysisPrintForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1000, 695)
        Controls.Add(PagePreview)
        Controls.Add(StatusLabel)
        Controls.Add(PageSettingsButton)
        Controls.Add(PrintActionButton)
        Controls.Add(CloseActionButton)
        Font = New Font("Yu Gothic UI", 9F)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MinimumSize = New Size(820, 560)
        Name = "AnalysisPrintForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = resources.GetString("$this.Text")
        ResumeLayout(False)

    End Sub

End Class
