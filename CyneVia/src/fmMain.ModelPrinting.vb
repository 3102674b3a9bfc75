' Turns the selected printable view into printer output and preview images, and supplies
' recent-document paths and preview cache names for the file screen. Model views are drawn to a
' bitmap sized from the paper in millimetres. Planar models go through a GDI path and all others
' through OpenGL; the result is then padded out to the printer's printable area. Printer metrics
' are cached in printPageMetricsKey and printPageMetrics, keyed by printer name and paper size, so
' repeated preview refreshes do not reopen the printer. Printing either hands a layout view
' straight to the printer or draws one prebuilt page bitmap in the PrintPage handler.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports IxviToAutomation
Imports RalveLin
Imports RalveLin.UserInterface
Imports RalveLin.Settings
Imports RalveLin.Forms
Imports RalveLin.Forms.Controls
Imports RalveLin.Utility

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

#Region "Printing"

    Private Function CreateModelPrintBitmap(modelView As ModelView, requestedSize As Size, paper As FilePrintView.PrintPaperSizeChoice, scaleDenominator As Double, Optional contentOffsetMillimeters As PointF = Nothing) As Bitmap
        ' The 320×240 floor applies to both the blank result and the rendered one, so callers can
        ' get a bitmap larger than they asked for.
        Dim width As Integer = Math.Max(320, requestedSize.Width)
        Dim height As Integer = Math.Max(240, requestedSize.Height)

        Dim result As Bitmap = Nothing
        Try
            ' An empty or missing model gives a plain white bitmap without reading any printer
            ' metrics.
            If modelView.Model Is Nothing OrElse modelView.Model.Count = 0 Then
                result = New Bitmap(width, height)
                Using canvas As Graphics = Graphics.FromImage(result)
                    canvas.Clear(Color.White)
                End Using
                Return result
            End If

            Dim printableAreaMillimeters As RectangleF = GetSelectedPrinterPrintableAreaMillimeters(paper)
            Dim paperContentRectangle As Rectangle = CreatePaperContentRectangle(width, height, paper, printableAreaMillimeters)
            ' The smaller of the two axis ratios is used so that whole millimetres fit on both
            ' axes. For A4 at 2100×2970 px both ratios are 10 px/mm.
            Dim pixelsPerMillimeter As Double = Math.Min(width / paper.WidthMillimeters, height / paper.HeightMillimeters)
            Dim placementFactor As Double = 0.0
            ' A denominator of zero or less leaves placementFactor at 0.0, and the renderers
            ' receive that value as it is. Otherwise, for example, 10 px/mm at 1:50 gives 0.2.
            If scaleDenominator > 0.0 Then
                placementFactor = pixelsPerMillimeter / scaleDenominator
            End If
            Dim contentBitmap As Bitmap = CreateModelPrintContentBitmap(modelView, paperContentRectangle.Size, placementFactor, pixelsPerMillimeter, contentOffsetMillimeters)
            ' When the printable area covers the whole bitmap, the content bitmap is returned
            ' directly instead of being copied onto a second white canvas.
            If paperContentRectangle.Location = Point.Empty AndAlso paperContentRectangle.Size = New Size(width, height) Then
                Return contentBitmap
            End If

            result = New Bitmap(width, height)
            ' The content bitmap is disposed here whether or not the copy succeeds, because only
            ' result is returned to the caller.
            Using contentBitmap
                Using canvas As Graphics = Graphics.FromImage(result)
                    canvas.Clear(Color.White)
                    ' The content is drawn at its own size, so nearest-neighbour and half pixel
                    ' offset keep its pixels unresampled at the printable-area offset.
                    canvas.InterpolationMode = InterpolationMode.NearestNeighbor
                    canvas.PixelOffsetMode = PixelOffsetMode.Half
                    canvas.DrawImageUnscaled(contentBitmap, paperContentRectangle.Location)
                End Using
            End Using
            Return result
        Catch
            ' Only result needs disposing here. If drawing fails, contentBitmap is already
            ' released by its Using block.
            result?.Dispose()
            Throw
        End Try
    End Function

    Private Function CreateSupersampledModelPrintPreviewBitmap(modelView As ModelView, previewSize As Size, paper As FilePrintView.PrintPaperSizeChoice, scaleDenominator As Double, Optional contentOffsetMillimeters As PointF = Nothing) As Bitmap
        ' Non-planar models are rendered once at preview size. Only planar models are drawn larger
        ' and scaled down.
        If Not IsPlanarPrintModel(modelView.Model) Then
            Return CreateModelPrintBitmap(modelView, previewSize, paper, scaleDenominator, contentOffsetMillimeters)
        End If

        Dim sourceSize As Size = GetSupersampledModelPrintPreviewSize(previewSize, paper)
        Dim sourceBitmap As Bitmap = CreateModelPrintBitmap(modelView, sourceSize, paper, scaleDenominator, contentOffsetMillimeters)
        ' When the supersampled size equals the preview size, no downscale is done and the
        ' rendered bitmap is handed over unchanged.
        If sourceSize = previewSize Then
            Return sourceBitmap
        End If

        Try
            ' The bitmap uses premultiplied ARGB, and its sides are clamped to at least 1 px so
            ' the constructor never gets zero.
            Dim result As New Bitmap(Math.Max(1, previewSize.Width), Math.Max(1, previewSize.Height), Imaging.PixelFormat.Format32bppPArgb)
            Try
                Using canvas As Graphics = Graphics.FromImage(result)
                    canvas.Clear(Color.White)
                    ' SourceCopy writes the scaled pixels over the white clear instead of blending
                    ' with it.
                    canvas.CompositingMode = CompositingMode.SourceCopy
                    canvas.CompositingQuality = CompositingQuality.HighQuality
                    canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
                    canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
                    canvas.SmoothingMode = SmoothingMode.HighQuality
                    Using imageAttributes As New Imaging.ImageAttributes()
                        ' TileFlipXY makes bicubic sampling near the edges read mirrored source
                        ' pixels instead of the empty area outside, so the borders do not darken.
                        imageAttributes.SetWrapMode(WrapMode.TileFlipXY)
                        canvas.DrawImage(sourceBitmap, New Rectangle(0, 0, result.Width, result.Height), 0, 0, sourceBitmap.Width, sourceBitmap.Height, GraphicsUnit.Pixel, imageAttributes)
                    End Using
                End Using
                Return result
            Catch
                result.Dispose()
                Throw
            End Try
        Finally
            ' The large source bitmap is disposed on success and on failure alike. Only the
            ' downscaled result leaves this method.
            sourceBitmap.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The supersample ratio is the one at which the preview would reach the 254 dpi print size,
    ''' capped at 4.
    ''' </summary>
    Private Shared Function GetSupersampledModelPrintPreviewSize(previewSize As Size, paper As FilePrintView.PrintPaperSizeChoice) As Size
        Dim previewWidth As Integer = Math.Max(1, previewSize.Width)
        Dim previewHeight As Integer = Math.Max(1, previewSize.Height)
        Dim printSourceSize As Size = GetPrintBitmapPixelSize(paper, 254, 3600)
        ' Example: an A4 print source is 2100×2970. For a 600×848 preview the ratios are 3.5 and
        ' about 3.502, so ratio is 3.5 and the source becomes 2100×2968.
        Dim ratio As Double = Math.Min(4.0, Math.Min(printSourceSize.Width / CDbl(previewWidth), printSourceSize.Height / CDbl(previewHeight)))
        ' Gains below 1.25× are skipped. A 2000×2800 preview of A4 gets a ratio of 1.05 and keeps
        ' its own size, which the caller then returns without scaling.
        If ratio < 1.25 Then Return New Size(previewWidth, previewHeight)
        Return New Size(
            Math.Max(previewWidth, CInt(Math.Round(previewWidth * ratio))),
            Math.Max(previewHeight, CInt(Math.Round(previewHeight * ratio))))
    End Function

    Private Function CreateModelPrintContentBitmap(modelView As ModelView, contentSize As Size, placementFactor As Double, pixelsPerMillimeter As Double, contentOffsetMillimeters As PointF) As Bitmap
        ' The offset is converted from paper millimetres to content pixels. For example, 5 mm at
        ' 10 px/mm gives 50 px.
        Dim placementOffsetX As Double = contentOffsetMillimeters.X * pixelsPerMillimeter
        Dim placementOffsetY As Double = contentOffsetMillimeters.Y * pixelsPerMillimeter
        If IsPlanarPrintModel(modelView.Model) Then
            Return CreateModelGdiPrintBitmap(modelView, contentSize, placementFactor, pixelsPerMillimeter, placementOffsetX, placementOffsetY)
        End If
        ' The default line width comes from the Printing.DefaultLineWidth setting, which is 0.25
        ' when unset, the same value the GDI path uses.
        Return PaintToOpenGL.PaintToBitmap(modelView, contentSize.Width, contentSize.Height, 1.05, placementFactor, Color.White, pixelsPerMillimeter, Settings.GlobalSettings.GetDoubleValue("Printing.DefaultLineWidth", 0.25), placementOffsetX, placementOffsetY, False, 0.0, 0.25)
    End Function

    ''' <summary>
    ''' A model counts as planar when its Z extent is within max(eps, MaxSide × 1e-10). For a
    ''' 1000-unit model that is 1e-7, unless eps is larger.
    ''' </summary>
    Private Shared Function IsPlanarPrintModel(model As Model) As Boolean
        If model Is Nothing OrElse model.Count = 0 Then Return False
        Dim extent As BoundingCube = model.Extent
        Return Not extent.IsEmpty AndAlso extent.ZDiff <= Math.Max(Precision.eps, extent.MaxSide * 0.0000000001)
    End Function

    Private Shared Function CreateModelGdiPrintBitmap(modelView As ModelView, contentSize As Size, placementFactor As Double, pixelsPerMillimeter As Double, placementOffsetX As Double, placementOffsetY As Double) As Bitmap
        Dim result As New Bitmap(Math.Max(1, contentSize.Width), Math.Max(1, contentSize.Height))
        Try
            Dim bounds As New Rectangle(0, 0, result.Width, result.Height)
            ' When no projection can be built, the result is a blank white page instead of an
            ' error.
            Dim previewProjection As Projection = modelView.CreatePreviewProjection(bounds, -1.05, placementFactor, placementOffsetX, placementOffsetY, False)
            If previewProjection Is Nothing Then
                Using canvas As Graphics = Graphics.FromImage(result)
                    canvas.Clear(Color.White)
                End Using
                Return result
            End If

            Dim gdiPrinter As New PrintToGDI(result)
            ' LineWidthFactor maps paper millimetres to world units, as pixels per millimetre
            ' divided by pixels per world unit. It is set only when both values are finite and
            ' positive; otherwise PrintToGDI keeps its own factor.
            Dim worldToDeviceFactor As Double = Math.Abs(previewProjection.WorldToDeviceFactor)
            If worldToDeviceFactor > Precision.eps AndAlso Not Double.IsNaN(pixelsPerMillimeter) AndAlso Not Double.IsInfinity(pixelsPerMillimeter) AndAlso pixelsPerMillimeter > 0.0 Then
                gdiPrinter.LineWidthFactor = pixelsPerMillimeter / worldToDeviceFactor
            End If
            gdiPrinter.DefaultLineWidth = Settings.GlobalSettings.GetDoubleValue("Printing.DefaultLineWidth", 0.25)
            ' When this is reached from CreateModelPrintContentBitmap the model is planar, so the
            ' final flag is True there whatever the display mode.
            gdiPrinter.PrintToBitmap(modelView.Model, previewProjection, modelView.GetVisibleLayers(), Settings.GlobalSettings.GetBoolValue("Printing.GDIShading", False), Not previewProjection.ShowFaces OrElse previewProjection.Display = Projection.DisplayMode.WireFrame OrElse IsPlanarPrintModel(modelView.Model))
            Return result
        Catch
            result.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The printable area in millimetres is mapped to pixels using a separate scale for each axis.
    ''' </summary>
    Private Shared Function CreatePaperContentRectangle(width As Integer, height As Integer, paper As FilePrintView.PrintPaperSizeChoice, printableAreaMillimeters As RectangleF) As Rectangle
        Dim pixelsPerMillimeter As Double = width / paper.WidthMillimeters
        Dim pixelsPerMillimeterY As Double = height / paper.HeightMillimeters
        Dim left As Integer = CInt(Math.Round(printableAreaMillimeters.Left * pixelsPerMillimeter))
        Dim top As Integer = CInt(Math.Round(printableAreaMillimeters.Top * pixelsPerMillimeterY))
        Dim right As Integer = CInt(Math.Round(printableAreaMillimeters.Right * pixelsPerMillimeter))
        Dim bottom As Integer = CInt(Math.Round(printableAreaMillimeters.Bottom * pixelsPerMillimeterY))
        ' The clamps keep the rectangle inside the bitmap and at least 1×1 px. For example, a left
        ' edge past the width becomes width−1, and right becomes left+1.
        left = Math.Max(0, Math.Min(width - 1, left))
        top = Math.Max(0, Math.Min(height - 1, top))
        right = Math.Max(left + 1, Math.Min(width, right))
        bottom = Math.Max(top + 1, Math.Min(height, bottom))
        Return Rectangle.FromLTRB(left, top, right, bottom)
    End Function

    Private Function GetSelectedPrinterPageMetrics(paper As FilePrintView.PrintPaperSizeChoice) As PrinterPageMetrics
        ' Sizes are written with round-trip invariant formatting, so the key changes only when the
        ' printer or the exact paper dimensions change.
        Dim key As String = String.Join("|", {filePrintView?.SelectedPrinterName, paper.WidthMillimeters.ToString("R", Globalization.CultureInfo.InvariantCulture), paper.HeightMillimeters.ToString("R", Globalization.CultureInfo.InvariantCulture)})
        If String.Equals(printPageMetricsKey, key, StringComparison.Ordinal) Then Return printPageMetrics
        ' The key is stored before the read. A failed read is therefore cached as Nothing too, and
        ' is not retried until the printer or the paper changes.
        printPageMetricsKey = key
        printPageMetrics = Nothing
        Try
            Using document As PrintDocument = CreateConfiguredPrintDocument(paper)
                printPageMetrics = PrinterPageMetrics.Read(document.DefaultPageSettings)
            End Using
        Catch ex As Exception
            Trace.WriteLine("[IxviTo Print Area] Could not read configured printer metrics: " & ex.Message)
        End Try
        Return printPageMetrics
    End Function

    Private Function GetSelectedPrinterPrintableAreaMillimeters(paper As FilePrintView.PrintPaperSizeChoice) As RectangleF
        Dim metrics As PrinterPageMetrics = GetSelectedPrinterPageMetrics(paper)
        ' When no metrics are available, the whole sheet is treated as printable, which makes the
        ' content rectangle cover the full bitmap.
        If metrics IsNot Nothing Then Return metrics.GetPreviewPrintableArea(paper.WidthMillimeters, paper.HeightMillimeters)
        Return New RectangleF(0, 0, CSng(paper.WidthMillimeters), CSng(paper.HeightMillimeters))
    End Function

    Private Function GetSelectedPrinterPaperNotice(paper As FilePrintView.PrintPaperSizeChoice) As String
        Dim metrics As PrinterPageMetrics = GetSelectedPrinterPageMetrics(paper)
        ' The notice is empty when the metrics cannot be read or when the driver's paper matches
        ' the requested size. Otherwise it reports both sizes.
        If metrics Is Nothing OrElse metrics.Matches(paper.WidthMillimeters, paper.HeightMillimeters) Then Return String.Empty
        Return DialogText.Format("選択したプリンターは用紙を{0:0.#} × {1:0.#} mmに置き換えています。プレビューは指定した{2:0.#} × {3:0.#} mmで表示しています。印刷するには、このサイズに対応したプリンターまたは用紙を選択してください。", metrics.PaperMillimeters.Width, metrics.PaperMillimeters.Height, paper.WidthMillimeters, paper.HeightMillimeters)
    End Function

    Private Function CreateLayoutPrintPreviewBitmap(layoutView As LayoutView, requestedSize As Size, paper As FilePrintView.PrintPaperSizeChoice) As Bitmap
        Using document As PrintDocument = CreateConfiguredPrintDocument(paper)
            Dim width As Integer = Math.Max(320, requestedSize.Width)
            Dim height As Integer = Math.Max(240, requestedSize.Height)
            ' In GDI printing mode the layout is rendered straight onto the preview bitmap through
            ' PrintToGDI, with the page rectangle set to the bitmap bounds. The print controller
            ' is not used for it.
            If Settings.GlobalSettings.GetIntValue("Printing.PrintingMode", CInt(PrintingMode.Simple)) = CInt(PrintingMode.GDI) Then
                Dim preview As New Bitmap(width, height)
                Try
                    Dim controller As New PreviewPrintController()
                    document.PrintController = controller
                    Using canvas As Graphics = Graphics.FromImage(preview)
                        canvas.Clear(Color.White)
                        Dim pageRectangle As New Rectangle(0, 0, preview.Width, preview.Height)
                        Dim pageArgs As New PrintPageEventArgs(canvas, pageRectangle, pageRectangle, document.DefaultPageSettings)
                        Dim printer As New PrintToGDI(layoutView)
                        printer.OnPrintPage(document, pageArgs)
                    End Using
                    Return preview
                Catch
                    preview.Dispose()
                    Throw
                End Try
            End If

            Dim previewController As New PreviewPrintController()
            document.PrintController = previewController
            ' Mono's preview controller makes the page image as the paper is listed (portrait) and leaves Landscape
            ' out, which cut a landscape sheet off; the preview takes the paper turned instead.
            If document.DefaultPageSettings.Landscape Then
                Dim listed As PaperSize = document.DefaultPageSettings.PaperSize
                ' Swapping width and height while clearing Landscape gives the same sheet shape
                ' without relying on the controller to honour Landscape.
                document.DefaultPageSettings.PaperSize = New PaperSize(listed.PaperName, listed.Height, listed.Width)
                document.DefaultPageSettings.Landscape = False
            End If
            layoutView.Print(document)
            ' Only the first preview page is shown. It is stretched to the requested size
            ' regardless of its own aspect ratio.
            Dim pages() As PreviewPageInfo = previewController.GetPreviewPageInfo()
            Try
                If pages Is Nothing OrElse pages.Length = 0 OrElse pages(0).Image Is Nothing Then
                    Throw New InvalidOperationException(DialogText.Get("印刷ページが生成されませんでした。"))
                End If
                Dim result As New Bitmap(width, height)
                Using canvas As Graphics = Graphics.FromImage(result)
                    canvas.Clear(Color.White)
                    canvas.InterpolationMode = InterpolationMode.NearestNeighbor
                    canvas.PixelOffsetMode = PixelOffsetMode.Half
                    canvas.DrawImage(pages(0).Image, New Rectangle(0, 0, result.Width, result.Height))
                End Using
                Return result
            Finally
                ' Every page image the controller produced is disposed, including pages after the
                ' first and the case where the exception above was thrown.
                If pages IsNot Nothing Then
                    For Each page As PreviewPageInfo In pages
                        page?.Image?.Dispose()
                    Next
                End If
            End Try
        End Using
    End Function

    Private Function CreateConfiguredPrintDocument(paper As FilePrintView.PrintPaperSizeChoice) As PrintDocument
        Dim document As New PrintDocument()
        Dim selectedPrinterName As String = filePrintView?.SelectedPrinterName
        ' A blank name keeps the system default printer. Mono throws NullReferenceException for a
        ' name that no installed printer has, after taking the name; IsValid below then refuses it.
        Try
            If Not String.IsNullOrWhiteSpace(selectedPrinterName) Then document.PrinterSettings.PrinterName = selectedPrinterName
        Catch ex As NullReferenceException
        End Try
        ' Using a printer the settings mark as invalid would fail later, so the document is
        ' disposed and an error is raised before any paper is set up.
        If Not document.PrinterSettings.IsValid Then
            document.Dispose()
            Throw New InvalidOperationException(DialogText.Get("選択したプリンターを使用できません。"))
        End If

        ' PaperSize is always expressed portrait (short side as width), with orientation carried
        ' by the Landscape flag. A 297×210 sheet becomes 827×1169 hundredths of an inch,
        ' landscape.
        Dim isLandscape As Boolean = paper.WidthMillimeters > paper.HeightMillimeters
        Dim shortSideMillimeters As Double = If(isLandscape, paper.HeightMillimeters, paper.WidthMillimeters)
        Dim longSideMillimeters As Double = If(isLandscape, paper.WidthMillimeters, paper.HeightMillimeters)
        Dim widthHundredthsInch As Integer = Math.Max(1, CInt(Math.Round(shortSideMillimeters / 0.254)))
        Dim heightHundredthsInch As Integer = Math.Max(1, CInt(Math.Round(longSideMillimeters / 0.254)))

        Dim printerSize As PaperSize = Nothing
        For Each candidate As PaperSize In document.PrinterSettings.PaperSizes
            ' The printer's sizes are matched within 2 hundredths of an inch on each side, so
            ' rounding from millimetres still finds the standard size. Otherwise a custom size is
            ' made.
            If Math.Abs(candidate.Width - widthHundredthsInch) <= 2 AndAlso Math.Abs(candidate.Height - heightHundredthsInch) <= 2 Then
                printerSize = candidate
                Exit For
            End If
        Next
        If printerSize Is Nothing Then printerSize = New PaperSize("IxviTo Custom", widthHundredthsInch, heightHundredthsInch)

        document.DefaultPageSettings.PaperSize = printerSize
        document.DefaultPageSettings.Landscape = isLandscape
        ' Zero margins with OriginAtMargins off place the graphics origin at the hard margin,
        ' which the PrintPage handler compensates for.
        document.DefaultPageSettings.Margins = New Printing.Margins(0, 0, 0, 0)
        document.OriginAtMargins = False
        Return document
    End Function

    Private Sub OnFilePrintPrinterPropertiesRequested(sender As Object, e As EventArgs)
        If filePrintView Is Nothing OrElse filePrintView.SelectedPaperSize Is Nothing Then Return
        Try
            Using document As PrintDocument = CreateConfiguredPrintDocument(filePrintView.SelectedPaperSize)
                Using dialog As New PrintDialog()
                    dialog.Document = document
                    dialog.AllowCurrentPage = False
                    dialog.AllowSelection = False
                    dialog.AllowSomePages = False
                    dialog.UseEXDialog = True
                    If dialog.ShowDialog(Me) = DialogResult.OK Then
                        ' Only the printer name chosen in the dialog is kept. Other dialog
                        ' settings go away with the document, and the next print builds a fresh
                        ' one.
                        filePrintView.SelectPrinter(dialog.PrinterSettings.PrinterName)
                    End If
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("プリンターの設定を開けませんでした。") & Environment.NewLine & ex.Message, G_PROG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OnFilePrintRequested(sender As Object, e As EventArgs)
        Dim selectedViewIndex As Integer? = filePrintView?.SelectedViewIndex
        ' The request returns when the selected index is negative or beyond printableViews.
        If Not selectedViewIndex >= 0 OrElse selectedViewIndex >= printableViews.Count Then Return
        Dim paper As FilePrintView.PrintPaperSizeChoice = filePrintView.SelectedPaperSize
        If paper Is Nothing Then Return
        ' Output settings are applied before the document is configured, so the print uses the
        ' current choices from the print screen.
        ApplyFilePrintOutputSettings()
        filePrintView.SetBusy(True, DialogText.Get("印刷データを作成しています…"))
        ShowStatusProgress(True, 0, DialogText.Get("印刷データ作成中"))
        Try
            Using Document As PrintDocument = CreateConfiguredPrintDocument(paper)
                Dim notice As String = GetSelectedPrinterPaperNotice(paper)
                ' A paper substitution by the driver is treated as a failure, so nothing is sent
                ' and the catch below shows the notice.
                If Not String.IsNullOrEmpty(notice) Then Throw New InvalidOperationException(notice)
                Dim selectedLayoutView As LayoutView = TryCast(printableViews(selectedViewIndex.Value), LayoutView)
                Dim contentOffsetMillimeters As PointF = filePrintView.PreviewOffsetMillimeters
                ' Offsets below 0.0001 mm count as zero. Any real offset sends even layout views
                ' through the bitmap path, so the printout keeps the placement set in the preview.
                Dim usesInteractivePreviewPlacement As Boolean = Math.Abs(contentOffsetMillimeters.X) >= 0.0001F OrElse Math.Abs(contentOffsetMillimeters.Y) >= 0.0001F
                If selectedLayoutView IsNot Nothing AndAlso Not usesInteractivePreviewPlacement Then
                    ShowStatusProgress(True, 70, DialogText.Get("プリンターへ送信中"))
                    selectedLayoutView.Print(Document)
                Else
                    ' Page bitmaps are rendered at 180 dpi with the long side capped at 5200 px.
                    ' A4 gives 1488×2105.
                    Dim pxSize As Size = GetPrintBitmapPixelSize(paper, 180, 5200)
                    Dim imagePrintBitmap As Bitmap = CreatePrintableViewBitmap(printableViews(selectedViewIndex.Value), pxSize, paper, filePrintView.ScaleDenominator, contentOffsetMillimeters)
                    Try
                        ' The handler captures the bitmap, which is disposed once Print returns.
                        ' HasMorePages stays at its default of False, so exactly one page is
                        ' printed.
                        AddHandler Document.PrintPage,
                            Sub(Sender2, DrawPageEvtArgs)
                                ' The page bitmap covers the paper, in hundredths of an inch from its corner.
                                DrawPageEvtArgs.Graphics.DrawImage(imagePrintBitmap, New RectangleF(-DrawPageEvtArgs.PageSettings.HardMarginX, -DrawPageEvtArgs.PageSettings.HardMarginY, CSng(paper.WidthMillimeters / 0.254), CSng(paper.HeightMillimeters / 0.254)))
                            End Sub
                        ShowStatusProgress(True, 70, DialogText.Get("プリンターへ送信中"))
                        Document.Print()
                    Finally
                        imagePrintBitmap?.Dispose()
                    End Try
                End If
            End Using
            filePrintView.SetBusy(False, Nothing)
            filePrintView.SetStatus(DialogText.Get("印刷データをプリンターへ送信しました。"))
        Catch ex2 As Exception
            Trace.WriteLine("[IxviTo Print] " & ex2.ToString())
            filePrintView.SetBusy(False, Nothing)
            filePrintView.SetStatus(DialogText.Get("印刷できませんでした。"))
            MessageBox.Show(Me, DialogText.Get("印刷できませんでした。") & Environment.NewLine & ex2.Message, G_PROG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ShowStatusProgress(False, 0, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Each side is scaled proportionally so the long side fits maximumSide, and the 320×240 floors
    ''' are reapplied afterwards. A0 at 254 dpi goes from 8410×11890 to 2546×3600.
    ''' </summary>
    Private Shared Function GetPrintBitmapPixelSize(paper As FilePrintView.PrintPaperSizeChoice, dpi As Double, maximumSide As Integer) As Size
        Dim width As Integer = Math.Max(320, CInt(Math.Round(paper.WidthMillimeters / 25.4 * dpi)))
        Dim height As Integer = Math.Max(240, CInt(Math.Round(paper.HeightMillimeters / 25.4 * dpi)))
        Dim longSide As Integer = Math.Max(width, height)
        If longSide > maximumSide Then
            Dim ratio As Double = maximumSide / longSide
            width = Math.Max(320, CInt(Math.Round(width * ratio)))
            height = Math.Max(240, CInt(Math.Round(height * ratio)))
        End If
        Return New Size(width, height)
    End Function

    Private Sub OnFileHomeOpenRequested(fileName As String)
        OpenDocumentFromFileScreen(fileName)
    End Sub

    Private Function GetRecentDocumentPaths() As IEnumerable(Of String)
        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim recentFiles() As String = MRUFiles.GetAllMRUFiles()
        ' The stored list is walked from its last entry to its first. Because duplicates are
        ' dropped by a case-insensitive path set, the first occurrence in that reversed order is
        ' the one kept.
        For index As Integer = recentFiles.Length - 1 To 0 Step -1
            Dim entry As String = recentFiles(index)
            If String.IsNullOrWhiteSpace(entry) Then Continue For
            ' A trailing ";"-separated part is cut off only when the separator lies past index 1.
            ' Otherwise the whole entry is taken as the path.
            Dim separatorIndex As Integer = entry.LastIndexOf(";"c)
            Dim documentPath As String = If(separatorIndex > 1, entry.Substring(0, separatorIndex), entry).Trim()
            documentPath = NormalizeDocumentFilePath(documentPath)
            ' Entries that are blank after normalising, missing on disk, of an unsupported type or
            ' already listed are skipped.
            If String.IsNullOrWhiteSpace(documentPath) OrElse Not File.Exists(documentPath) OrElse Not IsSupportedDrawingFile(documentPath) OrElse Not seen.Add(documentPath) Then Continue For
            result.Add(documentPath)
        Next
        Return result
    End Function

    Private Shared Function GetRecentDocumentFileType(fileName As String) As String
        ' The double extension is tested first because GetExtension alone would report ".json". A
        ' name with no extension is reported as "jdc".
        If fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase) Then Return "jdc.json"
        Dim extension As String = Path.GetExtension(fileName)
        If String.IsNullOrWhiteSpace(extension) Then Return "jdc"
        Return extension.TrimStart("."c).ToLowerInvariant()
    End Function

    Private Shared Function IsSupportedDrawingFile(fileName As String) As Boolean
        If fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase) Then Return True
        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".jdc", ".dxf", ".dwg", ".jww", ".p21", ".sfc", ".step", ".stp", ".stl"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function GetRecentPreviewCacheFileName(fileName As String) As String
        Dim cacheDirectory As String = Path.Combine(DeploymentSettings.LocalProfile, "PreviewCache")
        Directory.CreateDirectory(cacheDirectory)
        ' The path is made full and upper-cased so that case variants share one cache entry.
        ' Changing the fixed suffix makes every existing cached preview unreachable.
        Dim key As String = Path.GetFullPath(fileName).ToUpperInvariant() & "|" & "animation-view-v7-ordered-fills"
        ' The file name is the SHA-256 of the key as 64 hexadecimal characters plus ".png". The
        ' cache directory is created as a side effect.
        Dim hash As String = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))).Replace("-", "") & ".png"
        Return Path.Combine(cacheDirectory, hash)
    End Function

#End Region

End Class
