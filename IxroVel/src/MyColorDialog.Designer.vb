Partial Class MyColorDialog
    Inherits System.Windows.Forms.Form

    ' コントロール
    Private trkR, trkG, trkB As TrackBar
    Private numR, numG, numB As NumericUpDown
    Private pnlPreview As Panel
    Private btnOk, btnCancel As Button
    Private picWheel As PictureBox

    Private Sub InitializeComponent()

    End Sub

End Class
