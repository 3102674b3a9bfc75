<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisBeamConditionForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisBeamConditionForm))
        Me.ValuesGrid = New System.Windows.Forms.PropertyGrid()
        Me.OkActionButton = New System.Windows.Forms.Button()
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.NotesLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ValuesGrid
        '
        resources.ApplyResources(Me.ValuesGrid, "ValuesGrid")
        Me.ValuesGrid.Name = "ValuesGrid"
        Me.ValuesGrid.PropertySort = System.Windows.Forms.PropertySort.NoSort
        Me.ValuesGrid.ToolbarVisible = False
        '
        'OkActionButton
        '
        resources.ApplyResources(Me.OkActionButton, "OkActionButton")
        Me.OkActionButton.Name = "OkActionButton"
        '
        'CancelActionButton
        '
        resources.ApplyResources(Me.CancelActionButton, "CancelActionButton")
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Name = "CancelActionButton"
        '
        'NotesLabel
        '
        resources.ApplyResources(Me.NotesLabel, "NotesLabel")
        Me.NotesLabel.Name = "NotesLabel"
        '
        'AnalysisBeamConditionForm
        '
        Me.AcceptButton = Me.OkActionButton
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.Controls.Add(Me.ValuesGrid)
        Me.Controls.Add(Me.NotesLabel)
        Me.Controls.Add(Me.OkActionButton)
        Me.Controls.Add(Me.CancelActionButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AnalysisBeamConditionForm"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ValuesGrid As PropertyGrid
    Friend WithEvents OkActionButton As Button
    Friend WithEvents CancelActionButton As Button
    Friend WithEvents NotesLabel As Label
End Class
