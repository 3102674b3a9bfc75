''' <summary>
''' A dialog, built entirely in code, for picking an opaque RGB color with a hue/saturation wheel,
''' three trackbars, three numeric boxes and a preview panel. _Color holds the single current value.
''' Setting the Color property pushes it into every control through UpdateUIFromColor. Moving a
''' trackbar rebuilds _Color in SlidersChanged, and a numeric box only moves its own trackbar. The
''' _isUpdating flag stops these handlers from feeding values back into each other while code is
''' writing to the controls.
''' </summary>
Public Class MyColorDialog

    ''' <summary>
    ''' Stays True while code writes control values, so the ValueChanged handlers those writes raise
    ''' return without doing anything.
    ''' </summary>
    Private _isUpdating As Boolean = False

    ' 色プロパティ
    Private _Color As Color = Color.White
    Public Property Color As Color
        Get
            Return _Color
        End Get
        Set(value As Color)
            _Color = value
            ' Setting Color before the controls exist does no harm, because UpdateUIFromColor
            ' exits while trkR is Nothing.
            UpdateUIFromColor()
        End Set
    End Property

    Public Sub New()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(MyColorDialog))
        Me.Text = resources.GetString("$this.Text")   'システム色の設定
        Me.ClientSize = New Size(460, 250)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowInTaskbar = False

        ' --- 色相環 ---
        picWheel = New PictureBox With {
            .Bounds = New Rectangle(10, 10, 200, 200),
            .Cursor = Cursors.Cross
        }
        ' The wheel is drawn once at 200 px. Wheel_MouseUpdate derives its radius from
        ' picWheel.Width, so the image size and the box size must stay equal.
        picWheel.Image = GenerateColorWheel(200)
        ' MouseDown and MouseMove share one handler, so the user can click or drag with the left
        ' button to pick colors continuously.
        AddHandler picWheel.MouseDown, AddressOf Wheel_MouseUpdate
        AddHandler picWheel.MouseMove, AddressOf Wheel_MouseUpdate
        Me.Controls.Add(picWheel)

        ' --- プレビューパネル ---
        pnlPreview = New Panel With {
            .Bounds = New Rectangle(220, 10, 220, 40),
            .BorderStyle = BorderStyle.Fixed3D
        }
        Me.Controls.Add(pnlPreview)

        ' --- RGBスライダー & NumericUpDown ---
        CreateColorRow("R:", 60, trkR, numR)
        CreateColorRow("G:", 100, trkG, numG)
        CreateColorRow("B:", 140, trkB, numB)

        ' --- OKボタン ---
        btnOk = New Button With {
            .Text = "OK",
            .Bounds = New Rectangle(280, 200, 75, 25),
            .DialogResult = DialogResult.OK
        }
        btnOk.FlatStyle = FlatStyle.Flat
        Me.Controls.Add(btnOk)
        ' Each button's DialogResult lets Enter close the dialog as OK and Esc close it as Cancel.
        ' The caller then reads Color.
        Me.AcceptButton = btnOk

        ' --- Cancelボタン ---
        btnCancel = New Button With {
            .Text = resources.GetString("btnCancel.Text"),
            .Bounds = New Rectangle(365, 200, 75, 25),
            .DialogResult = DialogResult.Cancel
        }
        btnCancel.FlatStyle = FlatStyle.Flat
        Me.Controls.Add(btnCancel)
        Me.CancelButton = btnCancel

        ' 初期表示
        UpdateUIFromColor()
    End Sub

    Private Sub CreateColorRow(label As String, y As Integer, ByRef trk As TrackBar, ByRef num As NumericUpDown)
        Dim lbl As New Label With {.Text = label, .Bounds = New Rectangle(220, y + 5, 25, 20)}
        trk = New TrackBar With {
            .Bounds = New Rectangle(245, y, 140, 30),
            .Minimum = 0,
            .Maximum = 255,
            .TickFrequency = 16
        }
        num = New NumericUpDown With {
            .Bounds = New Rectangle(390, y, 50, 20),
            .Minimum = 0,
            .Maximum = 255
        }
        ' A VB lambda cannot capture ByRef parameters, so the new controls are copied to locals
        ' first.
        Dim rowTrk As TrackBar = trk
        Dim rowNum As NumericUpDown = num

        AddHandler trk.ValueChanged, AddressOf SlidersChanged
        AddHandler num.ValueChanged, Sub(s, e)
                                         ' The numeric box only moves its trackbar. The trackbar's
                                         ' ValueChanged then runs SlidersChanged. For example,
                                         ' typing 128 into numG sets trkG to 128, and _Color gets
                                         ' G = 128.
                                         If Not _isUpdating Then rowTrk.Value = rowNum.Value
                                     End Sub

        Me.Controls.Add(lbl)
        Me.Controls.Add(trk)
        Me.Controls.Add(num)
    End Sub

    Private Sub SlidersChanged(sender As Object, e As EventArgs)
        ' The Nothing checks cover events raised while CreateColorRow is still building the rows.
        If _isUpdating OrElse trkR Is Nothing OrElse trkG Is Nothing OrElse trkB Is Nothing Then Exit Sub

        _isUpdating = True

        ' Writing a numeric box raises its lambda, but the lambda sees _isUpdating and does
        ' nothing.
        numR.Value = trkR.Value
        numG.Value = trkG.Value
        numB.Value = trkB.Value

        ' The three-argument FromArgb sets alpha to 255. Drawing is qualified because the Color
        ' property shadows the type name.
        _Color = Drawing.Color.FromArgb(trkR.Value, trkG.Value, trkB.Value)
        pnlPreview.BackColor = _Color

        _isUpdating = False
    End Sub

    Private Sub UpdateUIFromColor()
        If trkR Is Nothing Then Exit Sub

        _isUpdating = True

        ' Writing a trackbar raises SlidersChanged, which exits because the flag is set, so _Color
        ' stays exactly as it was assigned.
        trkR.Value = _Color.R
        trkG.Value = _Color.G
        trkB.Value = _Color.B

        numR.Value = _Color.R
        numG.Value = _Color.G
        numB.Value = _Color.B

        pnlPreview.BackColor = _Color

        _isUpdating = False
    End Sub

    Private Sub Wheel_MouseUpdate(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ' This geometry mirrors GenerateColorWheel. With width 200, the radius is 100 and rr
            ' is 98. A click at (198,100) gives dist 98, angle 0 and sat 1, which is pure red
            ' (255,0,0).
            Dim radius As Single = CType(picWheel.Width, Single) / 2.0F
            Dim rr As Single = radius - 2.0F
            Dim dx As Single = e.X - radius
            Dim dy As Single = e.Y - radius
            Dim dist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
            ' Clicks outside the drawn circle are ignored.
            If dist <= rr Then
                Dim angle As Single = CType((CSng(Math.Atan2(dy, dx)) * 180.0 / Math.PI), Single)
                ' Atan2 returns -180 to 180 degrees. Screen Y points down, so hue increases
                ' clockwise.
                If angle < 0 Then angle += 360
                Dim sat As Single = dist / rr
                Dim clr As Color = HsvToRgb(angle, sat, 1.0)
                ' Assigning through the property also refreshes the sliders and the preview.
                Me.Color = clr
            End If
        End If
    End Sub

    Private Function HsvToRgb(h As Double, s As Double, v As Double) As Color
        ' hi is the 60-degree sector (0 to 5), and Mod 6 folds h = 360 back to 0. For h = 90 with
        ' s = 1: hi = 1 and f = 0.5, so q = 127.5. That rounds to 128, giving (128,255,0).
        Dim hi As Integer = Convert.ToInt32(Math.Floor(h / 60)) Mod 6
        Dim f As Double = h / 60 - Math.Floor(h / 60)
        v *= 255
        ' Convert.ToInt32 rounds to the nearest integer, with halves going to the even neighbor.
        Dim vi As Integer = Convert.ToInt32(v)
        Dim p As Integer = Convert.ToInt32(v * (1 - s))
        Dim q As Integer = Convert.ToInt32(v * (1 - f * s))
        Dim t As Integer = Convert.ToInt32(v * (1 - (1 - f) * s))

        Select Case hi
            Case 0 : Return Color.FromArgb(255, vi, t, p)
            Case 1 : Return Color.FromArgb(255, q, vi, p)
            Case 2 : Return Color.FromArgb(255, p, vi, t)
            Case 3 : Return Color.FromArgb(255, p, q, vi)
            Case 4 : Return Color.FromArgb(255, t, p, vi)
            Case Else : Return Color.FromArgb(255, vi, p, q)
        End Select
    End Function

    Private Function GenerateColorWheel(size As Integer) As Bitmap
        ' SetPixel is called once per pixel, 40,000 times for size 200. Pixels outside the circle
        ' are left transparent.
        Dim bmp As New Bitmap(size, size)
        Dim radius As Single = CType(size, Single) / 2.0F
        Dim rr As Single = radius - 2.0F
        For y As Integer = 0 To size - 1
            For x As Integer = 0 To size - 1
                Dim dx As Single = x - radius
                Dim dy As Single = y - radius
                Dim dist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                If dist <= rr Then
                    Dim angle As Single = CType((CSng(Math.Atan2(dy, dx)) * 180.0 / Math.PI), Single)
                    If angle < 0 Then angle = angle + 360
                    Dim sat As Single = dist / rr
                    bmp.SetPixel(x, y, HsvToRgb(angle, sat, 1.0))
                Else
                    bmp.SetPixel(x, y, Color.Transparent)
                End If
            Next
        Next
        Return bmp
    End Function


End Class
