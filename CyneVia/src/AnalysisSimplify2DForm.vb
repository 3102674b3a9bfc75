' Collects the options for a 2D simplification, runs it on copies of the objects given to
' SetSource, and exposes the outcome through Prepared. Check and Apply both go through
' PrepareResult. Apply reuses a result that is still current and only closes the dialog with OK
' once a result exists. Every option control clears Prepared when it changes, so Apply never
' returns a result computed from older settings. The caller reads Prepared after the dialog
' returns OK.
Imports RalveLin.Analysis
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface

''' <summary>
''' 2次元輪郭の単純化：整理の条件を選び、確認してから適用します。Prepared が置き換える図形です。
''' </summary>
Public Class AnalysisSimplify2DForm
    Inherits Form

    ''' <summary>
    ''' Line cleanup is the only option on by default; the other two start unchecked.
    ''' </summary>
    Private ReadOnly cleanLinesCheck As New CheckBox With {.Text = DialogText.Get("重複線・細かい頂点を整理"), .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Tolerance ranges from 0.0001 to 1000 mm and moves in 0.01 steps, starting at 0.01.
    ''' </summary>
    Private ReadOnly toleranceInput As New NumericUpDown With {.DecimalPlaces = 4, .Minimum = 0.0001D, .Maximum = 1000D, .Increment = 0.01D, .Value = 0.01D, .Width = 90}
    Private ReadOnly holesCheck As New CheckBox With {.Text = DialogText.Get("小穴を省略"), .AutoSize = True}
    Private ReadOnly detailsCheck As New CheckBox With {.Text = DialogText.Get("切欠き・丸み・面取りを省略"), .AutoSize = True}
    ''' <summary>
    ''' No Increment is set, so the arrows keep the control's default step while the minimum is
    ''' 0.001.
    ''' </summary>
    Private ReadOnly featureSizeInput As New NumericUpDown With {.DecimalPlaces = 3, .Minimum = 0.001D, .Maximum = 100000D, .Value = 1D, .Width = 90}
    Private ReadOnly summaryLabel As New Label With {.AutoSize = False, .Dock = DockStyle.Fill}
    ''' <summary>
    ''' Never Nothing: a check run before SetSource simplifies an empty array.
    ''' </summary>
    Private sources As IGeoObject() = Array.Empty(Of IGeoObject)()

    ''' <summary>The simplification for the current options; Nothing until one succeeded.</summary>
    Public Property Prepared As AnalysisSimplify2DResult

    Public Sub New()
        Text = DialogText.Get("2次元図形の単純化")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 300)
        Dim options As New TableLayoutPanel With {.Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        options.Controls.Add(cleanLinesCheck, 0, 0)
        options.SetColumnSpan(cleanLinesCheck, 2)
        options.Controls.Add(New Label With {.Text = DialogText.Get("許容差 (mm)"), .AutoSize = True, .Margin = New Padding(20, 6, 3, 0)}, 0, 1)
        options.Controls.Add(toleranceInput, 1, 1)
        options.Controls.Add(holesCheck, 0, 2)
        options.SetColumnSpan(holesCheck, 2)
        options.Controls.Add(detailsCheck, 0, 3)
        options.SetColumnSpan(detailsCheck, 2)
        options.Controls.Add(New Label With {.Text = DialogText.Get("省略する大きさ (mm)"), .AutoSize = True, .Margin = New Padding(20, 6, 3, 0)}, 0, 4)
        options.Controls.Add(featureSizeInput, 1, 4)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 40, .Padding = New Padding(6)}
        Dim cancel As New Button With {.Text = DialogText.Get("キャンセル"), .DialogResult = DialogResult.Cancel, .Width = 90}
        Dim apply As New Button With {.Text = DialogText.Get("適用"), .Width = 90}
        Dim check As New Button With {.Text = DialogText.Get("確認"), .Width = 90}
        ' Right-to-left flow puts Cancel at the far right, then Apply, then Check.
        buttons.Controls.AddRange(New Control() {cancel, apply, check})
        Dim summaryPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 4, 12, 4)}
        summaryPanel.Controls.Add(summaryLabel)
        ' The Fill panel is added before the docked panels, so it is laid out last and takes only
        ' the space left between the options and the buttons.
        Controls.Add(summaryPanel)
        Controls.Add(buttons)
        Controls.Add(options)
        ' Apply has no DialogResult of its own, so Enter closes the dialog only through the
        ' handler below, after a successful preparation.
        AcceptButton = apply
        CancelButton = cancel
        AddHandler check.Click, Sub() PrepareResult()
        AddHandler apply.Click, Sub()
                                    ' If Check succeeded and nothing changed since, the stored
                                    ' result is kept; otherwise it prepares now, and on failure
                                    ' the dialog stays open showing the error.
                                    If Prepared Is Nothing AndAlso Not PrepareResult() Then Return
                                    DialogResult = DialogResult.OK
                                End Sub
        ' Any change of the options makes the previous check stale.
        For Each box In {cleanLinesCheck, holesCheck, detailsCheck}
            ' Each box gets its own handler, and each one only clears the result.
            AddHandler box.CheckedChanged, Sub() Prepared = Nothing
        Next
        AddHandler toleranceInput.ValueChanged, Sub() Prepared = Nothing
        AddHandler featureSizeInput.ValueChanged, Sub() Prepared = Nothing
    End Sub

    ''' <summary>The objects to simplify: curves or plane faces owned by the model.</summary>
    Public Sub SetSource(objects As IGeoObject())
        ' A Nothing argument becomes an empty array, so later code can read Length and Select
        ' safely.
        sources = If(objects, Array.Empty(Of IGeoObject)())
        ' A result prepared for the previous objects must not be applied to the new ones.
        Prepared = Nothing
        summaryLabel.Text = DialogText.Format("{0}個の図形を単純化します。［確認］で結果を表示します。", sources.Length)
    End Sub

    Private Function PrepareResult() As Boolean
        Dim settings As New AnalysisSimplify2DSettings With {
            .CleanLines = cleanLinesCheck.Checked,
            .Tolerance = CDbl(toleranceInput.Value),
            .RemoveSmallHoles = holesCheck.Checked,
            .RemoveSmallDetails = detailsCheck.Checked,
            .FeatureSize = CDbl(featureSizeInput.Value)}
        Try
            ' Finally restores the cursor even when Prepare throws.
            Cursor = Cursors.WaitCursor
            ' The kernel works on copies, so the drawing is untouched until the caller applies it.
            Dim simplified = AnalysisSimplify2D.Prepare(sources.Select(Function(o) o.Clone()).ToArray(), settings)
            ' The kernel's Summary is shown only when something changed; otherwise a fixed message
            ' is shown.
            summaryLabel.Text = If(simplified.Changed, simplified.Summary, DialogText.Get("単純化できる箇所はありませんでした。"))
            Prepared = simplified
            Return True
        Catch ex As Exception
            ' Clearing here keeps an older result from being applied after a failed check.
            Prepared = Nothing
            summaryLabel.Text = ex.Message
            Return False
        Finally
            Cursor = Cursors.Default
        End Try
    End Function

End Class
