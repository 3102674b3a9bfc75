' Drives a back-and-forth deformation playback on a bound AnalysisPreviewControl and keeps the
' toolbar's inputs in step with that preview. A 50 ms timer calls PlaybackTick, which measures
' real elapsed time with a stopwatch and hands it to AdvancePlayback. AdvancePlayback turns that
' time into a phase and then into a frame value sent to the preview. The scale input works in both
' directions: user edits go out through the callback given to Bind, and the preview's
' ResultDisplayChanged event writes its magnification back in. The synchronizing flag stops that
' write-back from being sent out again. Until Bind supplies a target, UpdateState keeps every
' input disabled.
Imports System.ComponentModel
Imports RalveLin.UserInterface

''' <summary>選択解析と共通の再生操作を提供するツールバー</summary>
Public Class AnalysisDeformationToolbar
    Inherits UserControl

    Private WithEvents preview As AnalysisPreviewControl
    Private ReadOnly playButton As Button
    Private ReadOnly stopButton As Button
    Private ReadOnly scaleInput As NumericUpDown
    Private ReadOnly periodInput As NumericUpDown
    Private ReadOnly repeatCheck As CheckBox
    Private ReadOnly colorCheck As CheckBox
    Private ReadOnly originalOutlineCheck As CheckBox
    ''' <summary>
    ''' Ticks arrive roughly 20 times a second, but each step uses the stopwatch's measured time, so
    ''' late or uneven ticks do not change the playback speed.
    ''' </summary>
    Private ReadOnly playbackTimer As New Timer With {.Interval = 50}
    Private ReadOnly clock As New Stopwatch
    Private ReadOnly helpTips As New ToolTip
    ''' <summary>
    ''' Callback set by Bind that receives the scale value on user edits; it stays Nothing until
    ''' Bind is called.
    ''' </summary>
    Private changeScale As Action(Of Double)
    ''' <summary>
    ''' Position within one round trip, from 0 to 1; AdvancePlayback maps it to the frame value.
    ''' </summary>
    Private phase As Double
    ''' <summary>
    ''' True while SynchronizeDisplay writes scaleInput, so ScaleChanged does not send the preview's
    ''' own value back through changeScale.
    ''' </summary>
    Private synchronizing As Boolean

    Public Sub New()
        playButton = New Button With {.Name = "PlayButton", .Text = DialogText.Get("▶ 再生"), .Size = New Size(80, 28), .Margin = New Padding(0, 0, 4, 0)}
        stopButton = New Button With {.Name = "StopButton", .Text = DialogText.Get("停止"), .Size = New Size(50, 28), .Margin = New Padding(0, 0, 6, 0)}
        ' The upper limit is Decimal.MaxValue so that any finite, non-negative magnification from
        ' the preview fits; SynchronizeDisplay clamps larger values to it.
        scaleInput = New NumericUpDown With {.Name = "ScaleInput", .Minimum = 0D, .Maximum = Decimal.MaxValue, .DecimalPlaces = 4, .Value = 1D, .Width = 78, .Margin = New Padding(0, 3, 6, 0)}
        ' The minimum of 0.5 keeps the period from being zero, so the division in AdvancePlayback
        ' never divides by zero.
        periodInput = New NumericUpDown With {.Name = "PeriodInput", .Minimum = 0.5D, .Maximum = 60D, .DecimalPlaces = 1, .Increment = 0.5D, .Value = 3D, .Width = 58, .Margin = New Padding(0, 3, 6, 0)}
        repeatCheck = New CheckBox With {.Name = "RepeatCheck", .Text = DialogText.Get("繰り返し"), .Checked = True, .Size = New Size(76, 28), .Margin = New Padding(0)}
        colorCheck = New CheckBox With {.Name = "ColorCheck", .Text = DialogText.Get("色も変化"), .Checked = True, .Size = New Size(78, 28), .Margin = New Padding(0)}
        originalOutlineCheck = New CheckBox With {.Name = "OriginalOutlineCheck", .Text = DialogText.Get("元の輪郭"), .Size = New Size(88, 28), .Margin = New Padding(0)}
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Size = New Size(844, 32)
        Dim panel = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        panel.Controls.AddRange(New Control() {playButton, stopButton, New Label With {.Text = DialogText.Get("最大倍率"), .AutoSize = True, .Margin = New Padding(0, 6, 4, 0)}, scaleInput, New Label With {.Text = DialogText.Get("往復 (秒)"), .AutoSize = True, .Margin = New Padding(0, 6, 4, 0)}, periodInput, repeatCheck, colorCheck, originalOutlineCheck})
        Controls.Add(panel)
        helpTips.SetToolTip(playButton, DialogText.Get("2D・3Dの線形応力解析後に使用できます。元の形→設定倍率の変形→元の形を再生します。振動・時間応答の解析ではありません。"))
        helpTips.SetToolTip(stopButton, DialogText.Get("再生を停止し、設定倍率の静止した結果表示に戻します。"))
        helpTips.SetToolTip(scaleInput, DialogText.Get("形状の変形倍率です。色の値には掛けません。1倍は実変位です。左側の「結果の変形倍率」と連動します。"))
        helpTips.SetToolTip(colorCheck, DialogText.Get("形状と同じ割合で0から計算結果の色へ変化します。凡例は0～計算結果の最大値に固定します。オフにすると結果の色を保持します。"))
        helpTips.SetToolTip(periodInput, DialogText.Get("表示上の1往復にかける秒数です。実際の荷重時間や振動周期ではありません。"))
        helpTips.SetToolTip(originalOutlineCheck, DialogText.Get("変位表示に変形前の輪郭を破線で重ねます。3Dは面の境界と外形を、裏側も含めて表示します。画像保存・印刷にも反映します。"))
        AddHandler playButton.Click, AddressOf PlayOrPause
        AddHandler stopButton.Click, Sub() StopPlayback()
        AddHandler scaleInput.ValueChanged, AddressOf ScaleChanged
        AddHandler colorCheck.CheckedChanged, Sub() preview?.AnimateResultColors(colorCheck.Checked)
        AddHandler originalOutlineCheck.CheckedChanged, Sub() preview?.ShowOriginalOutline(originalOutlineCheck.Checked)
        AddHandler playbackTimer.Tick, AddressOf PlaybackTick
        ' With no preview bound yet, this disables every input.
        UpdateState()
    End Sub

    ''' <summary>対象表示へ再生操作を接続します。</summary>
    Public Sub Bind(target As AnalysisPreviewControl, scaleChanged As Action(Of Double))
        ' Any animation on the previous target is ended before the target is swapped.
        StopPlayback()
        preview = target
        ' The checkbox handlers fire only when a box changes, so the current states are pushed to
        ' the new target here.
        preview?.AnimateResultColors(colorCheck.Checked)
        preview?.ShowOriginalOutline(originalOutlineCheck.Checked)
        changeScale = scaleChanged
        ' Pulls the target's magnification into the scale input and recomputes which inputs are
        ' enabled.
        SynchronizeDisplay()
    End Sub

    ''' <summary>再生中の場合にtrue。</summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return playbackTimer.Enabled
        End Get
    End Property

    ''' <summary>再生を一時停止し、現在の表示を保持します。</summary>
    Public Sub PausePlayback()
        If playbackTimer Is Nothing Then Return
        playbackTimer.Stop()
        ' Only the clock is reset here; phase is kept, so a paused playback holds its frame and
        ' resumes from it.
        clock.Reset()
        preview?.SetDeformationAnimationPlaying(False)
        UpdateState()
    End Sub

    ''' <summary>再生を停止し、設定倍率の静止した結果表示へ戻します。</summary>
    Public Sub StopPlayback()
        PausePlayback()
        phase = 0
        preview?.EndDeformationAnimation()
        UpdateState()
    End Sub

    Private Sub PlayOrPause(sender As Object, e As EventArgs)
        If IsPlaying Then
            PausePlayback()
            Return
        End If
        If preview Is Nothing OrElse Not preview.CanAnimateDeformation Then Return
        ' Resuming continues from the saved phase; playback restarts from 0 when no animation is
        ' active or when a non-repeating run has stopped at phase 1.
        If Not preview.IsDeformationAnimationActive OrElse phase >= 1.0 Then
            phase = 0
            preview.BeginDeformationAnimation()
        End If
        ' Restarting the clock makes the first tick measure only the time since Play was pressed.
        clock.Restart()
        preview.SetDeformationAnimationPlaying(True)
        playbackTimer.Start()
        UpdateState()
    End Sub

    Private Sub PlaybackTick(sender As Object, e As EventArgs)
        ' Stops the timer when the toolbar is hidden, the form is minimized, or the preview no
        ' longer has an active animation.
        If Not Visible OrElse FindForm()?.WindowState = FormWindowState.Minimized OrElse preview Is Nothing OrElse Not preview.IsDeformationAnimationActive Then
            PausePlayback()
            Return
        End If
        Dim seconds = clock.Elapsed.TotalSeconds
        ' The clock restarts even when nothing advances, so time that passes without content is
        ' discarded rather than applied later.
        clock.Restart()
        If preview.HasContent Then AdvancePlayback(seconds)
    End Sub

    ''' <summary>指定秒数だけ再生を進め、終了時の既定状態を確定します。</summary>
    Friend Sub AdvancePlayback(seconds As Double)
        ' Negative, NaN or infinite steps are ignored, and so is any call made while paused.
        If Not IsPlaying OrElse Not Double.IsFinite(seconds) OrElse seconds < 0.0 Then Return
        ' For example, with a 3 s period a 0.05 s tick adds about 0.0167 to phase.
        phase += seconds / Convert.ToDouble(periodInput.Value)
        If phase >= 1.0 Then
            If repeatCheck.Checked Then
                ' Keeps only the fractional part, so a phase of 1.02 becomes 0.02 and the cycle
                ' continues.
                phase -= Math.Floor(phase)
            Else
                ' Without repeat, phase is clamped to 1 (frame 0, the original shape) and playback
                ' pauses.
                phase = 1.0
                PausePlayback()
            End If
        End If
        ' Triangle wave: phase 0 gives 0, 0.25 gives 0.5, 0.5 gives 1 (full set scale), 0.75 gives
        ' 0.5 and 1 gives 0.
        preview.SetDeformationAnimationFrame(1.0 - Math.Abs(2.0 * phase - 1.0))
        UpdateState()
    End Sub

    Private Sub ScaleChanged(sender As Object, e As EventArgs)
        If synchronizing Then Return
        ' Reached only by user edits, because writes made by SynchronizeDisplay are filtered out
        ' above.
        changeScale?.Invoke(Convert.ToDouble(scaleInput.Value))
    End Sub

    ''' <summary>
    ''' Because the field is declared WithEvents, this handler moves to the new object whenever the
    ''' preview is reassigned.
    ''' </summary>
    Private Sub SynchronizeDisplay() Handles preview.ResultDisplayChanged
        If preview Is Nothing Then
            UpdateState()
            Return
        End If
        synchronizing = True
        Try
            Dim targetScale = preview.DeformationMagnification
            If Double.IsFinite(targetScale) AndAlso targetScale >= 0.0 Then
                ' Values at or above Decimal.MaxValue are clamped, since CDec would overflow on
                ' them; negative or non-finite values leave the input unchanged.
                scaleInput.Value = If(targetScale >= Decimal.MaxValue, Decimal.MaxValue, CDec(targetScale))
            End If
        Finally
            synchronizing = False
        End Try
        ' If the preview has ended the animation itself, phase is reset and the timer is stopped.
        If Not preview.IsDeformationAnimationActive Then
            phase = 0
            PausePlayback()
        End If
        UpdateState()
    End Sub

    ''' <summary>現在の再生対象に応じて操作の実行可否を反映します。</summary>
    Private Sub UpdateState()
        Dim available = preview IsNot Nothing AndAlso preview.CanAnimateDeformation
        playButton.Enabled = available : scaleInput.Enabled = available
        periodInput.Enabled = available : repeatCheck.Enabled = available
        colorCheck.Enabled = available
        ' Stop is enabled only while an animation is active, whether it is playing or paused.
        stopButton.Enabled = available AndAlso preview.IsDeformationAnimationActive
        playButton.Text = If(IsPlaying, DialogText.Get("Ⅱ 一時停止"), DialogText.Get("▶ 再生"))
        ' The outline option depends only on CanShowOriginalOutline, not on whether deformation
        ' can be animated.
        originalOutlineCheck.Enabled = preview IsNot Nothing AndAlso preview.CanShowOriginalOutline
    End Sub

    ''' <summary>非表示になった時に変形表示を静止結果へ戻します。</summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' This only pauses, so phase and the active animation survive being hidden.
        If Not Visible Then PausePlayback()
    End Sub

    ''' <summary>再生資源を解放し、表示対象の変形再生を終了します。</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            playbackTimer.Stop()
            playbackTimer.Dispose()
            helpTips.Dispose()
            ' Ends the animation on a preview that is still alive, so it is not left showing an
            ' animated frame.
            If preview IsNot Nothing AndAlso Not preview.IsDisposed Then preview.EndDeformationAnimation()
            preview = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
