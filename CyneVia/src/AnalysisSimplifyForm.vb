' Dialog that lets the user choose a simplification mode and, after closing with OK, exposes the
' chosen mode as a command identifier string through CommandId; OptionChanged keeps the button
' caption and help text in step with the checked option.
Imports RalveLin.UserInterface

Public Class AnalysisSimplifyForm

    Public ReadOnly Property CommandId As String
        Get
            ' The two-dimensional option wins over the fillet option; with neither checked, the
            ' face-removal id is returned.
            If TwoDimensionalOption.Checked Then
                Return "Analysis.Simplify2D"
            End If
            Return If(FilletOption.Checked, "MenuId.Fillet.Remove", "MenuId.Face.Remove")
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Runs once so the texts match the initial option state before any CheckedChanged event
        ' fires.
        OptionChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub SelectTwoDimensional()
        ' Setting Checked raises CheckedChanged, so OptionChanged refreshes both texts.
        TwoDimensionalOption.Checked = True
    End Sub

    Private Sub OptionChanged(sender As Object, e As EventArgs) Handles FilletOption.CheckedChanged, TwoDimensionalOption.CheckedChanged
        ExecuteButton.Text = If(TwoDimensionalOption.Checked, DialogText.Get("2次元の設定へ"), DialogText.Get("対象の選択へ"))
        HelpLabel.Text = If(TwoDimensionalOption.Checked,
            DialogText.Get("CADで選択した輪郭を対象に、線の整理と小穴・細部の省略を設定します。") & vbCrLf & DialogText.Get("次の画面で変更前後を確認してから適用できます。"),
            DialogText.Get("左ボタンでドラッグし、離すと対象をまとめて選択します。") & vbCrLf & DialogText.Get("クリックで追加・解除し、Enter または右上の✓で確定します。") & vbCrLf & If(FilletOption.Checked, DialogText.Get("フィレットは連続する面を一組として追加・解除します。"), DialogText.Get("荷重を受ける部分や解析に必要な穴・丸みは残してください。")))
    End Sub

    Private Sub ExecuteButton_Click(sender As Object, e As EventArgs) Handles ExecuteButton.Click
        ' Setting OK before closing lets the ShowDialog caller then read CommandId.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
