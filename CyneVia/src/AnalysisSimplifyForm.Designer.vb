<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisSimplifyForm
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
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisSimplifyForm))
        Me.WarningLabel = New System.Windows.Forms.Label()
        Me.WarningLabel.Name = "WarningLabel"
        Me.FilletOption = New System.Windows.Forms.RadioButton()
        Me.FilletOption.Name = "FilletOption"
        Me.FaceOption = New System.Windows.Forms.RadioButton()
        Me.FaceOption.Name = "FaceOption"
        Me.TwoDimensionalOption = New System.Windows.Forms.RadioButton()
        Me.TwoDimensionalOption.Name = "TwoDimensionalOption"
        Me.HelpLabel = New System.Windows.Forms.Label()
        Me.HelpLabel.Name = "HelpLabel"
        Me.ExecuteButton = New System.Windows.Forms.Button()
        Me.ExecuteButton.Name = "ExecuteButton"
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.CancelActionButton.Name = "CancelActionButton"
        Me.SuspendLayout()
        '
        'WarningLabel
        '
        Me.WarningLabel.Text = resources.GetString("WarningLabel.Text")
        Me.WarningLabel.Location = New System.Drawing.Point(20, 20)
        Me.WarningLabel.Size = New System.Drawing.Size(486, 56)
        '
        'FilletOption
        '
        Me.FilletOption.Text = resources.GetString("FilletOption.Text")
        Me.FilletOption.Checked = True
        Me.FilletOption.Location = New System.Drawing.Point(24, 90)
        Me.FilletOption.Size = New System.Drawing.Size(466, 30)
        '
        'FaceOption
        '
        Me.FaceOption.Text = resources.GetString("FaceOption.Text")
        Me.FaceOption.Location = New System.Drawing.Point(24, 128)
        Me.FaceOption.Size = New System.Drawing.Size(466, 30)
        '
        'TwoDimensionalOption
        '
        Me.TwoDimensionalOption.Text = resources.GetString("TwoDimensionalOption.Text")
        Me.TwoDimensionalOption.Location = New System.Drawing.Point(24, 166)
        Me.TwoDimensionalOption.Size = New System.Drawing.Size(480, 30)
        '
        'HelpLabel
        '
        Me.HelpLabel.Text = resources.GetString("HelpLabel.Text")
        Me.HelpLabel.Location = New System.Drawing.Point(20, 212)
        Me.HelpLabel.Size = New System.Drawing.Size(486, 52)
        '
        'ExecuteButton
        '
        Me.ExecuteButton.Text = resources.GetString("ExecuteButton.Text")
        Me.ExecuteButton.Location = New System.Drawing.Point(262, 277)
        Me.ExecuteButton.Size = New System.Drawing.Size(124, 34)
        '
        'CancelActionButton
        '
        Me.CancelActionButton.Text = resources.GetString("CancelActionButton.Text")
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(398, 277)
        Me.CancelActionButton.Size = New System.Drawing.Size(108, 34)
        '
        'AnalysisSimplifyForm
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.WarningLabel, Me.FilletOption, Me.FaceOption, Me.TwoDimensionalOption, Me.HelpLabel, Me.ExecuteButton, Me.CancelActionButton})
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Font = New System.Drawing.Font("Yu Gothic UI", 9.0!)
        Me.ClientSize = New System.Drawing.Size(526, 329)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = resources.GetString("$this.Text")
        Me.AcceptButton = Me.ExecuteButton
        Me.CancelButton = Me.CancelActionButton
        Me.Name = "AnalysisSimplifyForm"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents WarningLabel As Label
    Friend WithEvents FilletOption As RadioButton
    Friend WithEvents FaceOption As RadioButton
    Friend WithEvents TwoDimensionalOption As RadioButton
    Friend WithEvents HelpLabel As Label
    Friend WithEvents ExecuteButton As Button
    Friend WithEvents CancelActionButton As Button
End Class
