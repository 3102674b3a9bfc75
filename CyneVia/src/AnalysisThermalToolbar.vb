Imports RalveLin.UserInterface

''' <summary>
''' Thermal time-history playback toolbar: scrubbing, play/stop and an adjustable
''' playback period.  Frames are expressed in seconds so a time-history
''' temperature map can be animated.
''' </summary>
Public Class AnalysisThermalToolbar
    Inherits UserControl

    ''' <summary>
    ''' Occurs whenever the user or playback changes the selected animation frame.
    ''' </summary>
    Public Event FrameChanged(index As Integer)

    Private ReadOnly play As Button = New Button() With {.Name = "PlayButton", .Text = DialogText.Get("▶ 再生"), .Size = New Size(94, 28)}
    Private ReadOnly stopButton As Button = New Button() With {.Name = "StopButton", .Text = DialogText.Get("停止"), .Size = New Size(50, 28)}
    Private ReadOnly slider As New TrackBar() With {.Name = "TimeSlider", .Width = 200, .Height = 28, .AutoSize = False, .TickStyle = TickStyle.None}
    Private ReadOnly timeLabel As New Label() With {.Name = "TimeLabel", .Text = DialogText.Get("時刻：—"), .Width = 190, .Height = 28, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly period As New NumericUpDown() With {.Name = "PeriodInput", .Minimum = 1D, .Maximum = 120D, .Value = 6D, .Width = 48}
    Private ReadOnly repeat As New CheckBox() With {.Name = "RepeatCheck", .Text = DialogText.Get("繰り返し"), .Checked = True, .AutoSize = True}
    Private ReadOnly timer As New Timer() With {.Interval = 80}
    Private ReadOnly clock As New Stopwatch()
    ''' <summary>
    ''' Frame times in seconds, kept ascending for the binary search below; the last entry is the
    ''' full history length.
    ''' </summary>
    Private times() As Double = New Double() {}
    ''' <summary>
    ''' Fraction of the playback cycle from 0 to 1, where 1 means parked on the final frame.
    ''' </summary>
    Private phase As Double
    ''' <summary>
    ''' Set while code moves the slider, so the change handler keeps phase and does not raise
    ''' FrameChanged a second time.
    ''' </summary>
    Private synchronizing As Boolean

    ''' <summary>
    ''' Creates the time-history toolbar.
    ''' </summary>
    Public Sub New()
        AutoScaleDimensions = New SizeF(7.0F, 15.0F)
        AutoScaleMode = AutoScaleMode.Font
        Size = New Size(844, 32)

        Dim slots As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True}
        slots.Controls.AddRange(New Control() {
            play, stopButton, slider, timeLabel,
            New Label() With {.Text = DialogText.Get("再生 (秒)"), .AutoSize = True, .Margin = New Padding(0, 7, 2, 0)},
            period, repeat})
        Controls.Add(slots)

        AddHandler slider.ValueChanged, AddressOf SelectedFrameChanged
        ' Grabbing the slider pauses playback so the next tick does not override the drag.
        AddHandler slider.MouseDown, AddressOf PausePlayback
        AddHandler play.Click, AddressOf TogglePlayback
        AddHandler stopButton.Click, AddressOf Rewind
        AddHandler timer.Tick, AddressOf AdvanceFrame

        SetTimes(New Double() {})
    End Sub

    ''' <summary>
    ''' Selected frame index.
    ''' </summary>
    Public ReadOnly Property SelectedFrame As Integer
        Get
            Return slider.Value
        End Get
    End Property

    ''' <summary>
    ''' True while a playback timer is running.
    ''' </summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return timer.Enabled
        End Get
    End Property

    ''' <summary>
    ''' Replaces the time history, pauses playback and shows the final frame.
    ''' </summary>
    Public Sub SetTimes(values() As Double)
        PausePlayback()
        times = values
        synchronizing = True
        ' An empty history gives a maximum of 0 rather than -1.
        slider.Maximum = Math.Max(0, values.Length - 1)
        slider.Value = slider.Maximum
        synchronizing = False
        ' Phase 1 makes the next Play restart from frame 0.
        phase = 1D

        For Each item In New Control() {play, stopButton, slider, period, repeat}
            ' With fewer than two frames there is nothing to animate.
            item.Enabled = times.Length > 1
        Next

        UpdateTimeLabel()
    End Sub

    ''' <summary>
    ''' Selects a frame by index and moves the playback phase to its time.
    ''' </summary>
    Public Sub SelectFrame(index As Integer)
        slider.Value = Math.Clamp(index, 0, slider.Maximum)
        ' For times {0, 2, 4}, frame 1 gives phase 0.5; a zero or negative end time gives 0
        ' instead of dividing by it.
        phase = If(times.Length > 1 AndAlso times(times.Length - 1) > 0, times(slider.Value) / times(times.Length - 1), 0D)
    End Sub

    ''' <summary>
    ''' Steps the playback phase forward by <paramref name="seconds"/> seconds.
    ''' Each cycle takes <see cref="period"/> seconds; parking at the end (or
    ''' wrapping, with repeat) is handled in here.
    ''' </summary>
    Friend Sub AdvancePlayback(seconds As Double)
        If Not timer.Enabled OrElse times.Length < 2 Then Return

        ' The default period of 6 with an 80 ms tick adds 0.08 / 6, about 0.013, per tick.
        phase += seconds / period.Value

        If phase >= 1D Then
            If repeat.Checked Then
                ' The overshoot is kept, so 1.02 wraps to 0.02.
                phase -= Math.Floor(phase)
            Else
                phase = 1D
                PausePlayback()
            End If
        End If

        Dim target = phase * times(times.Length - 1)
        Dim frame = Array.BinarySearch(times, target)

        ' For times {0, 2, 4} and a target of 3, BinarySearch returns Not 2, which gives frame 1.
        If frame < 0 Then
            ' Sitting exactly on the frame time snaps to it; a point between
            ' frames takes the one that has already happened.
            frame = Math.Max(0, (Not frame) - 1)
        End If

        ' Ticks that stay inside one frame change nothing on screen and raise no event.
        If frame <> slider.Value Then
            ' Without this flag the handler would snap phase back to the frame's own time and drop
            ' the progress made between frames.
            synchronizing = True
            slider.Value = frame
            synchronizing = False
            UpdateTimeLabel()
            RaiseEvent FrameChanged(frame)
        End If
    End Sub

    ''' <summary>
    ''' Stops playback without rewinding the slider.
    ''' </summary>
    Public Sub PausePlayback()
        timer.Stop()
        clock.Reset()
        play.Text = DialogText.Get("▶ 再生")
    End Sub

    Private Sub UpdateTimeLabel()
        ' slider.Value is always a valid index here because Maximum is Length - 1.
        timeLabel.Text = If(times.Length = 0, DialogText.Get("解析後に時刻を選択できます"),
            DialogText.Format("時刻：{0:G6} / {1:G6} 秒", times(slider.Value), times(times.Length - 1)))
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)

        ' A playback timer on a hidden results window must stop, otherwise it
        ' keeps sending tick events into a window that is not on screen.
        If Not Visible AndAlso timer IsNot Nothing Then PausePlayback()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is not in the Controls collection, so the base class does not dispose it.
        If disposing Then timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub SelectedFrameChanged(sender As Object, e As EventArgs)
        UpdateTimeLabel()

        If Not synchronizing Then
            ' A user pick moves phase to that frame's time, so playback resumes from there.
            phase = If(times.Length > 1 AndAlso times(times.Length - 1) > 0, times(slider.Value) / times(times.Length - 1), 0D)
            RaiseEvent FrameChanged(slider.Value)
        End If
    End Sub

    Private Sub TogglePlayback(sender As Object, e As EventArgs)
        If timer.Enabled Then
            PausePlayback()
        ElseIf times.Length > 1 Then
            ' Pressing Play at the end starts over from the first frame.
            If phase >= 1D Then
                SelectFrame(0)
            End If

            ' Restarting here makes the first tick measure from the press, not from an old
            ' reading.
            clock.Restart()
            timer.Start()
            play.Text = DialogText.Get("Ⅱ 一時停止")
        End If
    End Sub

    Private Sub Rewind(sender As Object, e As EventArgs)
        PausePlayback()
        SelectFrame(0)
    End Sub

    Private Sub AdvanceFrame(sender As Object, e As EventArgs)
        ' A control that is hidden or whose form is minimised stops playback.
        If Visible Then
            Dim form = FindForm()
            Dim minimized = form IsNot Nothing AndAlso form.WindowState = FormWindowState.Minimized
            If minimized Then PausePlayback() : Exit Sub
        Else
            PausePlayback() : Exit Sub
        End If

        ' Uses the measured time rather than the 80 ms interval, so a late tick still advances by
        ' the real time passed.
        Dim elapsed = clock.Elapsed.TotalSeconds
        clock.Restart()
        AdvancePlayback(elapsed)
    End Sub
End Class
