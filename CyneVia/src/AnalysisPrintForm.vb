' Shows one analysis image with a caption in a print preview and prints it as a single landscape
' page. SetContent must be called first: it stores a private copy of the image and binds the
' PrintJob document to the preview, and any failure there disables printing. The page-setup and
' print buttons both work on that same PrintJob, so settings chosen in one carry into the preview
' and the printed output. PrintJob_PrintPage passes the stored image and caption to the shared
' DrawPage, which lays out title, scaled image and footer inside the margins.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Imports RalveLin.UserInterface

Public Class AnalysisPrintForm
    ''' <summary>
    ''' The form owns this copy of the image, and each call to SetContent replaces it.
    ''' </summary>
    Dim picture As Bitmap
    Dim caption As String

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetContent(image As Bitmap, title As String)
        ' Disposing the previous copy before cloning lets SetContent be called repeatedly without
        ' leaking bitmaps, and the clone means later disposal by the caller does not affect the
        ' preview.
        picture?.Dispose()
        picture = CType(image.Clone(), Bitmap)
        caption = title
        PrintJob.DocumentName = "CyneVia 解析図"
        Try
            ' An invalid printer is raised as an exception so the Catch below reports it in the
            ' status line and disables the print button.
            If Not PrintJob.PrinterSettings.IsValid Then
                Throw New InvalidPrinterException(PrintJob.PrinterSettings)
            End If
            PrintJob.DefaultPageSettings.Landscape = True
            PrintJob.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)
            PagePreview.Document = PrintJob
            RefreshPreview()
        Catch ex As Exception
            StatusLabel.Text = DialogText.Get("印刷プレビューを準備できません：") & ex.Message
            PrintActionButton.Enabled = False
        End Try
    End Sub

    Private Sub RefreshPreview()
        StatusLabel.Text = PrintJob.PrinterSettings.PrinterName & "　" &
                           PrintJob.DefaultPageSettings.PaperSize.PaperName
        PagePreview.InvalidatePreview()
    End Sub

    Private Sub PrintJob_PrintPage(sender As Object, e As PrintPageEventArgs) _
        Handles PrintJob.PrintPage
        ' With no content set, the print job is cancelled instead of printing an empty page.
        If picture Is Nothing Then
            e.Cancel = True
            Return
        End If
        DrawPage(e.Graphics, e.MarginBounds, picture, caption)
        ' Output is always exactly one page, whatever the image size.
        e.HasMorePages = False
    End Sub

    Friend Shared Sub DrawPage(g As Graphics, margins As Rectangle,
        image As Image, title As String)
        Using titleFont As New Font("Yu Gothic UI", 11),
              footerFont As New Font("Yu Gothic UI", 8)
            ' Layout bands: the title takes the top 48 units, the image starts 52 units down, and
            ' 76 units of height are reserved for title and footer. The footer is drawn 16 units
            ' above the bottom margin. Math.Max keeps the image area at least 1 unit high when
            ' margins are very small.
            Dim titleArea As New RectangleF(margins.X, margins.Y, margins.Width, 48)
            g.DrawString(title, titleFont, Brushes.Black, titleArea)
            Dim imageArea As New RectangleF(margins.X, margins.Y + 52,
                margins.Width, Math.Max(1, margins.Height - 76))
            ' The smaller ratio fits the whole image while keeping its aspect ratio. For a
            ' 1000×624 area and a 2000×1000 image, rate = min(0.5, 0.624) = 0.5, giving 1000×500
            ' centred with (624−500)/2 = 62 units above.
            Dim rate = Math.Min(imageArea.Width / image.Width,
                imageArea.Height / image.Height)
            Dim imageBounds As New RectangleF(
                imageArea.X + (imageArea.Width - image.Width * rate) / 2,
                imageArea.Y + (imageArea.Height - image.Height * rate) / 2,
                image.Width * rate,
                image.Height * rate)
            ' Saving and restoring the state keeps the interpolation change out of the footer
            ' drawing and out of the caller's Graphics.
            Dim state = g.Save()
            Try
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(image, imageBounds)
            Finally
                g.Restore(state)
            End Try
            g.DrawString(DialogText.Get("CyneVia　解析図"), footerFont,
                Brushes.Black, margins.X, margins.Bottom - 16)
        End Using
    End Sub

    Private Sub PageSettingsButton_Click(sender As Object, e As EventArgs) Handles PageSettingsButton.Click
        Try
            Using dialog As New PageSetupDialog With {
                .Document = PrintJob,
                .EnableMetric = True
            }
                ' Refreshing only on OK updates the preview and the printer and paper shown in the
                ' status line after settings change.
                If dialog.ShowDialog(Me) = DialogResult.OK Then RefreshPreview()
            End Using
        Catch ex As Exception
            StatusLabel.Text = ex.Message
        End Try
    End Sub

    Private Sub PrintActionButton_Click(sender As Object, e As EventArgs) Handles PrintActionButton.Click
        Try
            Using dialog As New PrintDialog With {
                .Document = PrintJob,
                .UseEXDialog = True,
                .AllowSomePages = False,
                .AllowSelection = False
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                ' Print runs the PrintPage handler above using the printer chosen in the dialog.
                PrintJob.Print()
                StatusLabel.Text = DialogText.Get("印刷データを送信しました。")
            End Using
        Catch ex As Exception
            ' Print errors are shown both in the status line and in a warning box, because the job
            ' has already left the dialog.
            StatusLabel.Text = DialogText.Get("印刷できません：") & ex.Message
            MessageBox.Show(Me, StatusLabel.Text, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CloseActionButton_Click(sender As Object, e As EventArgs) Handles CloseActionButton.Click
        Close()
    End Sub
End Class
