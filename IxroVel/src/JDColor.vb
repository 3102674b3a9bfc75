''' <summary>
''' The colour dialog of the drawing: the 255 indexed colours of ACColorMap.csv as swatches, ByLayer and ByBlock
''' (when ByLayerVisible), and "other colour" through MyColorDialog for any RGB colour. GET_Color shows it; on OK
''' COLOR_NO holds the colour number (1-255, 256 ByLayer, 0 ByBlock or an RGB colour) and COLOR_BASE the colour.
''' </summary>
Public Class JDColor

    ''' <summary>Colour 7 is shown black (a white drawing background); False shows it white.</summary>
    Public Property BlackCK As Boolean = True

    ''' <summary>Offers the ByLayer and ByBlock choices.</summary>
    Public Property ByLayerVisible As Boolean = True

    ''' <summary>The chosen colour number: 1-255 indexed, 256 ByLayer, 0 ByBlock or an RGB colour.</summary>
    Public Property COLOR_NO As Integer

    ''' <summary>The chosen colour (the starting colour when the dialog opens).</summary>
    Public Property COLOR_BASE As Color = Color.White

    ''' <summary>
    ''' Cell is the swatch pitch in pixels; each swatch is Cell - 2 = 14 px square, leaving a 2 px
    ''' gap. With 24 columns the 255 colours fill 11 rows (the last row index is (255 - 1) \ 24 =
    ''' 10), hence the 11 * Cell offsets below.
    ''' </summary>
    Private Const Cell As Integer = 16
    Private Const Columns As Integer = 24

    ''' <summary>
    ''' Builds a fresh form on every call and works on the copies pCOLOR_NO and pColor_base.
    ''' COLOR_NO and COLOR_BASE change only on OK, so Cancel or closing the window leaves them as
    ''' they were.
    ''' </summary>
    Public Function GET_Color(ByVal owner As IWin32Window) As DialogResult
        Dim map As New CsColorMap("ACColorMap.csv")
        pOK_FLG = False
        pCOLOR_NO = COLOR_NO
        pColor_base = COLOR_BASE
        Using dialog As New Form With {.Text = G_PROG_TITLE, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False,
                                        .MinimizeBox = False, .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterParent,
                                        .ClientSize = New Size(Columns * Cell + 20, 11 * Cell + 110)}
            Dim preview As New Panel With {.Bounds = New Rectangle(10, 11 * Cell + 20, 60, 30), .BorderStyle = BorderStyle.FixedSingle, .BackColor = COLOR_BASE}
            Dim numberLabel As New Label With {.Bounds = New Rectangle(80, 11 * Cell + 26, 200, 20)}
            ' Every pick goes through this, including the initial state, so the working copy,
            ' preview and label stay in step. Number 0 means ByBlock only with Color.Empty; with a
            ' real colour it is an RGB pick, so (0, 12/34/56) reads RGB 12,34,56.
            Dim choose = Sub(no As Integer, c As Color)
                             pCOLOR_NO = no
                             pColor_base = c
                             preview.BackColor = c
                             numberLabel.Text = If(no = 256, "ByLayer", If(no = 0, If(c = Color.Empty, "ByBlock", String.Format("RGB {0},{1},{2}", c.R, c.G, c.B)), "No. " & no.ToString()))
                         End Sub
            ' If the colour map failed to load, no swatches are built; the other-colour, ByLayer
            ' and ByBlock choices still work.
            If Not map.pIsError Then
                For no As Integer = 1 To 255
                    ' Each iteration gets its own copy, so each handler keeps its own number.
                    Dim index = no
                    Dim c As Color = If(no = 7 AndAlso Not BlackCK, Color.White, map.GET_COLOR(no))
                    ' The grid is row-major: number 25 is column 0, row 1 at (10, 26), and number
                    ' 255 is column 14, row 10 at (234, 170).
                    Dim swatch As New Panel With {.Bounds = New Rectangle(10 + ((no - 1) Mod Columns) * Cell, 10 + ((no - 1) \ Columns) * Cell, Cell - 2, Cell - 2),
                                                  .BackColor = c, .BorderStyle = BorderStyle.FixedSingle, .Cursor = Cursors.Hand}
                    AddHandler swatch.Click, Sub() choose(index, c)
                    ' Double-click picks and closes at once, because setting DialogResult on a
                    ' modal form ends ShowDialog.
                    AddHandler swatch.DoubleClick, Sub()
                                                       choose(index, c)
                                                       dialog.DialogResult = DialogResult.OK
                                                   End Sub
                    dialog.Controls.Add(swatch)
                Next
            End If
            Dim other As New Button With {.Text = "...", .Bounds = New Rectangle(10, 11 * Cell + 60, 60, 25)}
            AddHandler other.Click, Sub()
                                        Using picker As New MyColorDialog()
                                            ' The picker opens on the colour now previewed, and
                                            ' its result is stored as number 0 with that colour.
                                            picker.Color = preview.BackColor
                                            If picker.ShowDialog(dialog) = DialogResult.OK Then choose(0, picker.Color)
                                        End Using
                                    End Sub
            dialog.Controls.AddRange(New Control() {preview, numberLabel, other})
            If ByLayerVisible Then
                Dim byLayer As New Button With {.Text = "ByLayer", .Bounds = New Rectangle(80, 11 * Cell + 60, 70, 25)}
                Dim byBlock As New Button With {.Text = "ByBlock", .Bounds = New Rectangle(155, 11 * Cell + 60, 70, 25)}
                ' ByLayer and ByBlock both carry Color.Empty; only the number (256 or 0) tells
                ' them apart.
                AddHandler byLayer.Click, Sub() choose(256, Color.Empty)
                AddHandler byBlock.Click, Sub() choose(0, Color.Empty)
                dialog.Controls.AddRange(New Control() {byLayer, byBlock})
            End If
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Bounds = New Rectangle(dialog.ClientSize.Width - 170, dialog.ClientSize.Height - 35, 75, 25)}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(dialog.ClientSize.Width - 85, dialog.ClientSize.Height - 35, 75, 25)}
            dialog.Controls.AddRange(New Control() {ok, cancel})
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel
            ' This runs after the controls exist, so the preview and label show the incoming
            ' colour before the user picks.
            choose(COLOR_NO, COLOR_BASE)
            Dim result = dialog.ShowDialog(owner)
            If result = DialogResult.OK Then
                pOK_FLG = True
                COLOR_NO = pCOLOR_NO
                COLOR_BASE = pColor_base
            End If
            Return result
        End Using
    End Function

End Class
