' A toolbar that drives whichever preview control was last passed to Bind, through two navigation
' interfaces. Each button click casts the preview to the interface it needs and does nothing if
' the cast fails. Otherwise it runs the action and returns focus to the preview. The shared
' HandlePreviewKey offers the same fit and zoom steps from the keyboard, plus panning, for a
' preview's key handler to call.
Imports RalveLin.UserInterface

''' <summary>解析プレビューの表示操作（全体表示・拡大・縮小・視点）を提供するツールバー</summary>
Public Class AnalysisViewToolbar
    Inherits UserControl

    ''' <summary>
    ''' One zoom step: a button click or a + / - key zooms by this factor or by its inverse.
    ''' </summary>
    Private Const ZoomStep As Double = 1.25
    ''' <summary>An arrow key pans the preview by this many pixels.</summary>
    Private Const PanStep As Single = 40

    ''' <summary>
    ''' Set only by Bind. While it is Nothing, every click returns without acting.
    ''' </summary>
    Private preview As Control
    ''' <summary>
    ''' Holds only the direction buttons, so Bind can show or hide them without touching fit and
    ''' zoom.
    ''' </summary>
    Private ReadOnly viewButtons As New List(Of Control)
    ''' <summary>
    ''' Tips are set only in CreateButton, so the direction buttons get none.
    ''' </summary>
    Private ReadOnly helpTips As New ToolTip

    Public Sub New()
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Size = New Size(644, 30)
        Dim panel = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        panel.Controls.Add(CreateButton("FitButton", DialogText.Get("全体表示"), DialogText.Get("全体を表示します（Home）。"), Sub(view) view.FitView()))
        panel.Controls.Add(CreateButton("ZoomInButton", DialogText.Get("拡大"), DialogText.Get("拡大します（+）。"), Sub(view) view.ZoomBy(ZoomStep)))
        ' Zooming out uses the inverse factor, 1 / 1.25 = 0.8.
        panel.Controls.Add(CreateButton("ZoomOutButton", DialogText.Get("縮小"), DialogText.Get("縮小します（-）。"), Sub(view) view.ZoomBy(1 / ZoomStep)))
        ' Buttons appear in this order after the zoom buttons, with the isometric one first.
        For Each item In {(DialogText.Get("等角"), AnalysisViewDirection.IsometricSE),
                          (DialogText.Get("上"), AnalysisViewDirection.Top),
                          (DialogText.Get("正面"), AnalysisViewDirection.Front),
                          (DialogText.Get("右"), AnalysisViewDirection.Right),
                          (DialogText.Get("左"), AnalysisViewDirection.Left),
                          (DialogText.Get("背面"), AnalysisViewDirection.Back),
                          (DialogText.Get("下"), AnalysisViewDirection.Bottom)}
            ' Each click handler keeps its own direction from this per-iteration local.
            Dim direction = item.Item2
            ' The name comes from the enum member, for example "TopButton".
            Dim button = New Button With {.Name = direction.ToString() & "Button", .Text = item.Item1, .AutoSize = True, .Height = 26, .Margin = New Padding(0, 0, 4, 0)}
            AddHandler button.Click, Sub()
                                         Dim view3D = TryCast(preview, IAnalysis3DViewNavigation)
                                         If view3D Is Nothing Then Return
                                         ' Only IsometricSE is offered, so the other isometric
                                         ' values are never chosen from this toolbar.
                                         If direction = AnalysisViewDirection.IsometricSE Then view3D.ResetView() Else view3D.SetView(direction)
                                         ' Focus goes back to the preview so its keys reach
                                         ' HandlePreviewKey again.
                                         preview.Focus()
                                     End Sub
            viewButtons.Add(button)
            panel.Controls.Add(button)
        Next
        Controls.Add(panel)
        ' Starts with no target and with the direction buttons hidden.
        Bind(Nothing, False)
    End Sub

    Private Function CreateButton(name As String, text As String, tip As String, run As Action(Of IAnalysisViewNavigation)) As Button
        Dim button = New Button With {.Name = name, .Text = text, .AutoSize = True, .Height = 26, .Margin = New Padding(0, 0, 4, 0)}
        helpTips.SetToolTip(button, tip)
        AddHandler button.Click, Sub()
                                     Dim view = TryCast(preview, IAnalysisViewNavigation)
                                     If view Is Nothing Then Return
                                     run(view)
                                     preview.Focus()
                                 End Sub
        Return button
    End Function

    ''' <summary>
    ''' 表示操作の対象を接続します。視点ボタンは3D表示で、対象が視点切替に対応する場合だけ表示します。
    ''' </summary>
    Public Sub Bind(target As Control, threeDimensional As Boolean)
        preview = target
        ' Both conditions must hold, so a 3D-capable target bound with False still hides the
        ' direction buttons.
        Dim showViews = threeDimensional AndAlso TypeOf target Is IAnalysis3DViewNavigation
        For Each button In viewButtons
            button.Visible = showViews
        Next
    End Sub

    ''' <summary>
    ''' プレビュー上のキー操作：Home で全体表示、+ / - で拡大・縮小、矢印キーで移動。
    ''' </summary>
    Public Shared Sub HandlePreviewKey(target As Control, e As KeyEventArgs)
        Dim view = TryCast(target, IAnalysisViewNavigation)
        ' Keys already handled, or pressed with any modifier such as Ctrl, are left alone.
        If view Is Nothing OrElse e.Handled OrElse e.Modifiers <> Keys.None Then Return
        Select Case e.KeyCode
            Case Keys.Home
                view.FitView()
            ' Both the numeric-keypad key and the main-keyboard key are accepted.
            Case Keys.Add, Keys.Oemplus
                view.ZoomBy(ZoomStep)
            Case Keys.Subtract, Keys.OemMinus
                view.ZoomBy(1 / ZoomStep)
            Case Keys.Left
                ' Each arrow key pans by 40 pixels, with the sign opposite the key's direction:
                ' Left gives +40 and Right gives −40.
                view.PanBy(PanStep, 0)
            Case Keys.Right
                view.PanBy(-PanStep, 0)
            Case Keys.Up
                view.PanBy(0, PanStep)
            Case Keys.Down
                view.PanBy(0, -PanStep)
            Case Else
                ' Unlisted keys return here, so Handled stays False.
                Return
        End Select
        ' Set only after a view action has actually run.
        e.Handled = True
    End Sub

End Class
