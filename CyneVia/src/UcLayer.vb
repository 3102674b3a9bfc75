' A WinForms user control that shows one layer row with a visibility icon, a lock icon and a label
' holding a colour swatch and the layer title. The host sets the public fields and then calls
' ViewLayer to redraw. Hover and the current-layer flag both feed ApplyHighlight. Each left click
' stores which part was hit in CLICK_TYPE before raising ClickMain, and a right mouse-up on any
' part raises ContextRequested.
Imports CyneVia.IxroVel.Brushes
Imports CyneVia.IxroVel.Colors
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports CyneVia.fmMain

Public Class UcLayer
    ''' <summary>
    ''' コンテキスト選択
    ''' </summary>
    Public Event ClickMain As EventHandler
    Public Event ContextRequested As EventHandler
    ''' <summary>
    ''' Holds 0 until the first left click, then 1 for the row or label, 2 for the visibility icon
    ''' and 3 for the lock icon. It keeps the last value, so ClickMain handlers read it to tell
    ''' which part was clicked.
    ''' </summary>
    Public CLICK_TYPE As Integer = 0
    Private _isCurrentLayer As Boolean
    Private _isHovered As Boolean

    ''' <summary>
    ''' Write-only, so the current-layer state lives only in _isCurrentLayer.
    ''' </summary>
    Public WriteOnly Property Hyright As Boolean
        Set(value As Boolean)
            _isCurrentLayer = value
            ApplyHighlight()
        End Set
    End Property

    Private Sub ApplyHighlight()
        ' Either flag alone keeps the highlight, so leaving the row with the mouse does not clear
        ' the highlight of the current layer.
        Dim showHighlight As Boolean = _isCurrentLayer OrElse _isHovered
        Me.BackColor = If(showHighlight, Color.DarkBlue, Color.White)
        LAY_LA1.ForeColor = If(showHighlight, Color.White, Color.Black)
    End Sub


    ''' <summary>
    ''' These fields are only read by ViewLayer, so changes show once it is called again.
    ''' </summary>
    Public LayerIndex As Integer = 0
    Public Layer_Title As String = ""
    Public H_VISIBLE As Boolean = False
    Public H_Lock As Boolean = False
    Public LayerColor As Color = Color.Black
    Public LayerColorIsCadForeground As Boolean
    Public CadForegroundDisplayColor As Color = Color.Black

    Public Sub ViewLayer()
        If H_VISIBLE Then
            LAY_IC1.Image = My.Resources.ON16
        Else
            LAY_IC1.Image = My.Resources.OFF16
        End If
        LAY_IC1.Refresh()

        If H_Lock Then
            LAY_IC2.Image = My.Resources.Rock_on16
        Else
            LAY_IC2.Image = My.Resources.Rock_off16
        End If
        LAY_IC2.Refresh()

        ' === 円スウォッチとテキストラベルを合成して設定 ===
        Dim oldImg = LAY_LA1.Image

        ' 円スウォッチだけの画像を作成
        LAY_LA1.Image = CreateLayerColorSwatch(LayerColor, LayerColorIsCadForeground, CadForegroundDisplayColor)
        LAY_LA1.ImageAlign = ContentAlignment.MiddleLeft
        LAY_LA1.Padding = New Padding(0)

        ' 古いイメージを破棄
        If oldImg IsNot Nothing Then oldImg.Dispose()

        ' テキストの省略処理（円スウォッチ分の余白を確保）
        Dim g = LAY_LA1.CreateGraphics()
        Dim fullText = Layer_Title
        Dim displayed = ""
        ' Reserves 23 pixels for the swatch, and Math.Max keeps the width at zero or more on a
        ' narrow label.
        Dim available = Math.Max(0, LAY_LA1.Width - 23)

        ' Grows the prefix one character at a time, measuring it with the ellipsis appended. For
        ' example, if "Lay…" fits but "Laye…" does not, displayed ends as "Lay". An empty title
        ' skips the loop and shows as blank.
        For i = 1 To fullText.Length
            Dim sub1 = fullText.Substring(0, i)
            If g.MeasureString(sub1 & "…", LAY_LA1.Font).Width > available Then
                Exit For
            End If
            displayed = sub1
        Next

        If displayed.Length < fullText.Length Then
            ' The seven leading spaces push the text past the left-aligned swatch.
            LAY_LA1.Text = New String(" "c, 7) & displayed & "…"
        Else
            LAY_LA1.Text = New String(" "c, 7) & fullText
        End If
        g.Dispose()
        ApplyHighlight()
    End Sub


    Private Sub UcLayer_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove,
                                                                               LAY_LA1.MouseMove
        _isHovered = True
        ApplyHighlight()
    End Sub

    Private Sub UcLayer_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave,
                                                                           LAY_LA1.MouseLeave
        _isHovered = False
        ApplyHighlight()
    End Sub

    Private Sub UcLayer_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick,
                                                                               LAY_LA1.MouseClick
        ' 左クリック
        If e.Button = MouseButtons.Left Then
            CLICK_TYPE = 1
            RaiseEvent ClickMain(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub LAY_IC1_MouseClick(sender As Object, e As MouseEventArgs) Handles LAY_IC1.MouseClick
        ' 左クリック
        If e.Button = MouseButtons.Left Then
            CLICK_TYPE = 2
            ' Only the flag flips here, and the icon image changes when ViewLayer runs again.
            If H_VISIBLE = True Then
                H_VISIBLE = False
            Else
                H_VISIBLE = True
            End If
            RaiseEvent ClickMain(Me, EventArgs.Empty)
        End If

    End Sub

    Private Sub LAY_IC2_MouseClick(sender As Object, e As MouseEventArgs) Handles LAY_IC2.MouseClick
        ' 左クリック
        If e.Button = MouseButtons.Left Then
            CLICK_TYPE = 3
            If H_Lock = True Then
                H_Lock = False
            Else
                H_Lock = True
            End If
            RaiseEvent ClickMain(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub UcLayer_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp,
                                                                           LAY_LA1.MouseUp,
                                                                           LAY_IC1.MouseUp,
                                                                           LAY_IC2.MouseUp
        ' Right clicks are handled on MouseUp, and the click handlers act only on the left button,
        ' so a right click never raises ClickMain.
        If e.Button = MouseButtons.Right Then
            RaiseEvent ContextRequested(Me, EventArgs.Empty)
        End If
    End Sub

End Class
