' Draws the picture box's image stretched to the client size and shifted by ContentOffset, so
' callers can pan the preview by changing that offset. Each real change to the offset repaints the
' control, and with no image the standard PictureBox painting is used.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class DraggablePrintPreviewBox
    Inherits PictureBox

    Private contentOffsetValue As Point

    Public Overloads Property ContentOffset As Point
        Get
            Return contentOffsetValue
        End Get
        Set(value As Point)
            ' Invalidate runs only on an actual change, so assigning the same offset repeatedly
            ' causes no repaint.
            If contentOffsetValue <> value Then
                contentOffsetValue = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If Image Is Nothing Then
            MyBase.OnPaint(e)
            Return
        End If

        e.Graphics.Clear(BackColor)
        Dim origin = ContentOffset
        ' Math.Max keeps the rectangle at least 1x1 when the client area has collapsed to zero.
        Dim imageBounds = New Rectangle(origin.X, origin.Y, Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height))
        e.Graphics.DrawImage(Image, imageBounds)
    End Sub
End Class
