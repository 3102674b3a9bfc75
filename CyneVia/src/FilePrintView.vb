' Runs the settings pane and page preview of a print dialog. Combo boxes and check boxes collect
' the view, scale, paper, printer, color and output-mode choices, and the host reads them back
' through read-only properties. The class itself only raises the preview, print and
' printer-properties events. Setting changes go through SchedulePreviewRefresh, which restarts a
' 250 ms timer, so a burst of changes produces one PreviewRefreshRequested. The host renders and
' returns the bitmap through SetPreviewImage, which then owns it. Programmatic control updates run
' with suppressSettingEvents set, so they neither schedule refreshes nor re-enter handlers;
' dragging the preview pans a millimeter offset that is shown at once and re-rendered when the
' drag ends.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Globalization
Imports RalveLin
Imports RalveLin.Forms
Imports RalveLin.UserInterface

Public Class FilePrintView

    Public Delegate Sub PreviewRefreshRequestedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub PrintRequestedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub PrinterPropertiesRequestedEventHandler(sender As Object, e As EventArgs)

    Public Event PreviewRefreshRequested As PreviewRefreshRequestedEventHandler
    Public Event PrintRequested As PrintRequestedEventHandler
    Public Event PrinterPropertiesRequested As PrinterPropertiesRequestedEventHandler

    Public Sub New()
        InitializeComponent()
        DialogLocalization.LocalizeChoices(OutputModeComboBox)
        DialogLocalization.LocalizeChoices(ColorOutputComboBox)
        DoubleBuffered = True

        ' Each entry keeps its display label and a denominator; the fit-to-paper entry uses 0,
        ' which ScaleDenominator returns unchanged.
        PrintScaleComboBox.Items.AddRange(
            New Object() {
                New PrintScaleChoice(FitToPaperScaleLabel, 0),
                New PrintScaleChoice("1:1", 1),
                New PrintScaleChoice("1:2", 2),
                New PrintScaleChoice("1:5", 5),
                New PrintScaleChoice("1:10", 10),
                New PrintScaleChoice("1:20", 20),
                New PrintScaleChoice("1:50", 50),
                New PrintScaleChoice("1:100", 100)
            })
        ' Index 0 is fit-to-paper, which matches the initial lastValidScaleText and the default 0
        ' of lastValidScaleDenominator.
        PrintScaleComboBox.SelectedIndex = 0

        ' Item order is meaningful: UseGdiOutput and Configure treat index 1 as GDI output and
        ' index 0 as the other mode.
        OutputModeComboBox.Items.AddRange(New Object() {"画面品質（OpenGL）", "製図品質（GDI）"})
        OutputModeComboBox.SelectedIndex = 0

        ' ColorOutputMode and Configure use the index itself as the color mode, clamped to 0..2,
        ' so this order defines that numbering.
        ColorOutputComboBox.Items.AddRange(New Object() {"規定値", "カラー", "モノクロ"})
        ColorOutputComboBox.SelectedIndex = 0

        ' Printers must be loaded first, because RefreshPaperSizeChoices builds its list from the
        ' settings of the selected printer.
        LoadInstalledPrinters()
        RefreshPaperSizeChoices(297, 210)

        ' Debounce delay: each scheduled refresh restarts this interval, so the event fires 250 ms
        ' after the last change.
        previewTimer.Interval = 250
        AddHandler previewTimer.Tick, AddressOf OnPreviewTimerTick
        AddHandler Disposed, AddressOf OnFilePrintViewDisposed
        AddHandler PreviewHostPanel.SizeChanged, AddressOf OnPreviewHostSizeChanged
        AddHandler PreviewPictureBox.MouseDown, AddressOf OnPreviewMouseDown
        AddHandler PreviewPictureBox.MouseMove, AddressOf OnPreviewMouseMove
        AddHandler PreviewPictureBox.MouseUp, AddressOf OnPreviewMouseUp
        AddHandler PreviewPictureBox.MouseCaptureChanged, AddressOf OnPreviewMouseCaptureChanged
        AddHandler PreviewPictureBox.DoubleClick, AddressOf OnPreviewDoubleClick
        PreviewPictureBox.Cursor = Cursors.Hand
        ' Sizes and centers the picture box for the initial panel size before any preview exists.
        UpdatePreviewPaperBounds()
    End Sub

    Public ReadOnly Property SelectedViewIndex As Integer
        Get
            Return OutputViewComboBox.SelectedIndex
        End Get
    End Property

    ''' <summary>
    ''' Result priority: first the selected preset, but only while the editable text still equals
    ''' its label exactly; then the typed text, so uncommitted edits still count; then the last
    ''' committed value. Typed "1:3" yields 3 and "2:1" yields 0.5.
    ''' </summary>
    Public ReadOnly Property ScaleDenominator As Double
        Get
            Dim selectedScale = TryCast(PrintScaleComboBox.SelectedItem, PrintScaleChoice)
            If selectedScale IsNot Nothing _
                AndAlso String.Equals(PrintScaleComboBox.Text, selectedScale.Label, StringComparison.Ordinal) Then
                Return selectedScale.Denominator
            End If

            Dim denominator As Double
            Dim normalizedText As String = Nothing
            If TryParsePrintScale(PrintScaleComboBox.Text, denominator, normalizedText) Then
                Return denominator
            End If

            Return lastValidScaleDenominator
        End Get
    End Property

    ''' <summary>
    ''' Paper entry shown in PageSizeComboBox; ToString returns the label so the combo box displays
    ''' it.
    ''' </summary>
    Public NotInheritable Class PrintPaperSizeChoice
        Public Sub New(label As String, widthMillimeters As Double, heightMillimeters As Double)
            Me.Label = label
            Me.WidthMillimeters = widthMillimeters
            Me.HeightMillimeters = heightMillimeters
        End Sub

        Public ReadOnly Property Label As String
        Public ReadOnly Property WidthMillimeters As Double
        Public ReadOnly Property HeightMillimeters As Double

        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class

    Public ReadOnly Property SelectedPaperSize As PrintPaperSizeChoice
        Get
            Return TryCast(PageSizeComboBox.SelectedItem, PrintPaperSizeChoice)
        End Get
    End Property

    Public ReadOnly Property SelectedPrinterName As String
        Get
            ' With no installed printers this returns the placeholder text item that
            ' LoadInstalledPrinters adds.
            Return TryCast(PrinterComboBox.SelectedItem, String)
        End Get
    End Property

    Public ReadOnly Property UseGdiOutput As Boolean
        Get
            Return OutputModeComboBox.SelectedIndex = 1
        End Get
    End Property

    Public ReadOnly Property ColorOutputMode As Integer
        Get
            ' Clamped so that no selection (-1) reads as mode 0.
            Return Math.Max(0, Math.Min(2, ColorOutputComboBox.SelectedIndex))
        End Get
    End Property

    Public ReadOnly Property PreviewOffsetMillimeters As PointF
        Get
            Return previewOffsetMillimetersValue
        End Get
    End Property

    Public ReadOnly Property UseGdiShading As Boolean
        Get
            Return GdiShadingCheckBox.Checked
        End Get
    End Property

    Public ReadOnly Property UseGdiBitmap As Boolean
        Get
            Return GdiBitmapCheckBox.Checked
        End Get
    End Property

    Public ReadOnly Property UseDisplayOrder As Boolean
        Get
            Return UseDisplayOrderCheckBox.Checked
        End Get
    End Property

    Public ReadOnly Property PreviewPixelSize As Size
        Get
            Dim paperSize = CalculatePreviewPaperSize()
            ' Each dimension is at least 1 pixel, so callers never receive a zero size even when
            ' the panel is collapsed.
            Return New Size(Math.Max(1, paperSize.Width), Math.Max(1, paperSize.Height))
        End Get
    End Property

    ''' <summary>
    ''' Fits the selected paper's aspect ratio into the panel's padded client area. Example: 600×500
    ''' available with a 210×297 mm paper gives aspect 0.707; width 600 needs height 849, which
    ''' exceeds 500, so height becomes 500 and width CInt(500×0.707) = 354.
    ''' </summary>
    Private Function CalculatePreviewPaperSize() As Size
        Dim availableWidth = Math.Max(1, PreviewHostPanel.ClientSize.Width - PreviewHostPanel.Padding.Horizontal)
        Dim availableHeight = Math.Max(1, PreviewHostPanel.ClientSize.Height - PreviewHostPanel.Padding.Vertical)
        Dim paperSizeChoice = SelectedPaperSize
        If paperSizeChoice Is Nothing OrElse
           paperSizeChoice.WidthMillimeters <= 0 OrElse
           paperSizeChoice.HeightMillimeters <= 0 Then
            ' With no usable paper size, the preview simply fills the whole available area.
            Return New Size(availableWidth, availableHeight)
        End If

        Dim paperAspect = paperSizeChoice.WidthMillimeters / paperSizeChoice.HeightMillimeters
        Dim targetWidth = availableWidth
        Dim targetHeight = Math.Max(1, CInt(targetWidth / paperAspect))
        If targetHeight > availableHeight Then
            targetHeight = availableHeight
            targetWidth = Math.Max(1, CInt(targetHeight * paperAspect))
        End If

        Return New Size(targetWidth, targetHeight)
    End Function

    ''' <summary>
    ''' Centers the paper rectangle in the panel. The status label gets the same bounds so messages
    ''' overlay the paper area. The content offset is then recomputed because it scales with the
    ''' picture box size.
    ''' </summary>
    Private Sub UpdatePreviewPaperBounds()
        If PreviewHostPanel Is Nothing OrElse
           PreviewPictureBox Is Nothing Then Return
        If PreviewStatusLabel Is Nothing Then Return

        Dim paperSize = CalculatePreviewPaperSize()
        Dim x = Math.Max(0, (PreviewHostPanel.ClientSize.Width - paperSize.Width) \ 2)
        Dim y = Math.Max(0, (PreviewHostPanel.ClientSize.Height - paperSize.Height) \ 2)
        Dim paperBounds = New Rectangle(x, y, paperSize.Width, paperSize.Height)
        PreviewPictureBox.Bounds = paperBounds
        PreviewStatusLabel.Bounds = paperBounds
        UpdatePreviewContentOffset()
    End Sub

    ''' <summary>
    ''' Loads the host's state without side effects: the pan is reset, controls are set while events
    ''' are suppressed, and exactly one refresh is scheduled at the end.
    ''' </summary>
    Public Sub Configure(viewNames As IEnumerable(Of String),
                         selectedViewIndex As Integer,
                         useGdi As Boolean,
                         colorOutputMode As Integer,
                         gdiShading As Boolean,
                         gdiBitmap As Boolean,
                         useDisplayOrder As Boolean)
        ResetPreviewOffset()
        suppressSettingEvents = True
        Try
            OutputViewComboBox.Items.Clear()
            If viewNames IsNot Nothing Then
                For Each viewName In viewNames
                    OutputViewComboBox.Items.Add(viewName)
                Next
            End If
            If OutputViewComboBox.Items.Count > 0 Then
                ' Out-of-range indexes are clamped: 5 with three views selects 2, and a negative
                ' index selects 0; with no views nothing is selected.
                OutputViewComboBox.SelectedIndex = Math.Max(0, Math.Min(selectedViewIndex, OutputViewComboBox.Items.Count - 1))
            End If

            OutputModeComboBox.SelectedIndex = If(useGdi, 1, 0)
            ColorOutputComboBox.SelectedIndex = Math.Max(0, Math.Min(2, colorOutputMode))
            GdiShadingCheckBox.Checked = gdiShading
            GdiBitmapCheckBox.Checked = gdiBitmap
            UseDisplayOrderCheckBox.Checked = useDisplayOrder
            ' Called explicitly because the mode handler does not fire when the index is already
            ' the requested value.
            UpdateOutputModeControls()
        Finally
            suppressSettingEvents = False
        End Try

        SchedulePreviewRefresh()
    End Sub

    ''' <summary>
    ''' Non-positive sizes are ignored. Otherwise the list is rebuilt so that the requested size is
    ''' matched within 0.01 mm, or the first entry is used.
    ''' </summary>
    Public Sub SelectPaperSize(widthMillimeters As Double, heightMillimeters As Double)
        If widthMillimeters <= 0 OrElse heightMillimeters <= 0 Then Return
        RefreshPaperSizeChoices(widthMillimeters, heightMillimeters)
    End Sub

    ''' <summary>
    ''' Only an exact name match is applied; unknown or blank names leave the current printer.
    ''' Events are suppressed so OnAnySettingChanged does not also rebuild the list. The method
    ''' rebuilds it itself, keeping the current paper size or falling back to 297×210 mm.
    ''' </summary>
    Public Sub SelectPrinter(printerName As String)
        If String.IsNullOrWhiteSpace(printerName) Then Return
        Dim printerIndex = PrinterComboBox.FindStringExact(printerName)
        If printerIndex < 0 Then Return

        suppressSettingEvents = True
        Try
            PrinterComboBox.SelectedIndex = printerIndex
        Finally
            suppressSettingEvents = False
        End Try
        Dim selectedSize = SelectedPaperSize
        RefreshPaperSizeChoices(
            If(selectedSize Is Nothing, 297, selectedSize.WidthMillimeters),
            If(selectedSize Is Nothing, 210, selectedSize.HeightMillimeters))
        SchedulePreviewRefresh()
    End Sub

    ''' <summary>
    ''' When scaling is turned off, the scale is forced to 1:1 (index 1) and recorded as the last
    ''' valid value, so ScaleDenominator returns 1. The previous suppress state is restored rather
    ''' than cleared, so callers inside a suppressed block stay suppressed.
    ''' </summary>
    Public Sub SetScaleAvailable(available As Boolean)
        If Not available AndAlso PrintScaleComboBox.SelectedIndex <> 1 Then
            Dim previousSuppress = suppressSettingEvents
            suppressSettingEvents = True
            Try
                PrintScaleComboBox.SelectedIndex = 1
                lastValidScaleText = "1:1"
                lastValidScaleDenominator = 1
            Finally
                suppressSettingEvents = previousSuppress
            End Try
        End If

        PrintScaleComboBox.Enabled = available
        PrintScaleLabel.Text = If(
            available,
            DialogText.Get("印刷尺度"),
            DialogText.Get("印刷尺度（レイアウト設定）"))
    End Sub

    Public Sub SetPaperSizeAvailable(available As Boolean)
        PageSizeComboBox.Enabled = available
        PageSizeLabel.Text = If(
            available,
            DialogText.Get("ページサイズ"),
            DialogText.Get("ページサイズ（レイアウト設定）"))
    End Sub

    ''' <summary>
    ''' Takes ownership of the image. The old one is disposed only after the picture box has
    ''' switched, so the box never holds a disposed image. The rendered offset records the pan the
    ''' new image was drawn with; a drag made during rendering still shows as a residual shift.
    ''' Passing Nothing shows the status label instead.
    ''' </summary>
    Public Sub SetPreviewImage(image As Image)
        UpdatePreviewPaperBounds()
        Dim oldImage = previewImage
        previewImage = image
        renderedPreviewOffsetMillimetersValue = previewOffsetMillimetersValue
        PreviewPictureBox.Image = previewImage
        UpdatePreviewContentOffset()
        PreviewStatusLabel.Visible = image Is Nothing
        PreviewPictureBox.Visible = image IsNot Nothing
        If oldImage IsNot Nothing Then oldImage.Dispose()
    End Sub

    Public Sub SetBusy(isBusy As Boolean, Optional message As String = Nothing)
        ' Printing requires not being busy, print availability, an installed printer and at least one view.
        PrintButton.Enabled = Not isBusy AndAlso printAvailable AndAlso PrinterComboBox.Enabled AndAlso OutputViewComboBox.Items.Count > 0
        PreviewRefreshButton.Enabled = Not isBusy AndAlso OutputViewComboBox.Items.Count > 0
        OutputViewComboBox.Enabled = Not isBusy AndAlso OutputViewComboBox.Items.Count > 0
        SettingsStatusLabel.Text = If(message, String.Empty)
        ' While busy, the message (or a default text) covers the preview. When not busy and an
        ' image exists, the image is brought back to the front. When not busy with no image, the
        ' status label is left as it is.
        If isBusy Then
            PreviewStatusLabel.Text = If(String.IsNullOrWhiteSpace(message), DialogText.Get("印刷プレビューを作成しています…"), message)
            PreviewStatusLabel.Visible = True
            PreviewStatusLabel.BringToFront()
        ElseIf previewImage IsNot Nothing Then
            PreviewStatusLabel.Visible = False
            PreviewPictureBox.Visible = True
            PreviewPictureBox.BringToFront()
        End If
    End Sub

    Public Sub SetPrintAvailable(available As Boolean)
        ' Remembered so that later SetBusy calls keep printing disabled when the host has turned
        ' it off.
        printAvailable = available
        PrintButton.Enabled = available AndAlso PrinterComboBox.Enabled AndAlso OutputViewComboBox.Enabled AndAlso OutputViewComboBox.Items.Count > 0
    End Sub

    Public Sub SetStatus(message As String)
        SettingsStatusLabel.Text = If(message, String.Empty)
        ' The preview status text changes only while there is no image, so status messages never
        ' hide an existing preview.
        If previewImage Is Nothing Then
            PreviewStatusLabel.Text = If(String.IsNullOrWhiteSpace(message), DialogText.Get("印刷プレビューを作成します。"), message)
            PreviewStatusLabel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Lists the installed printers and selects the default printer when it is among them, or else
    ''' the first. With none installed, it adds a placeholder item and disables printing. The early
    ''' Return still runs Finally, which clears the suppress flag.
    ''' </summary>
    Private Sub LoadInstalledPrinters()
        suppressSettingEvents = True
        Try
            PrinterComboBox.Items.Clear()
            For Each printerName As String In PrinterSettings.InstalledPrinters
                PrinterComboBox.Items.Add(printerName)
            Next

            If PrinterComboBox.Items.Count = 0 Then
                PrinterComboBox.Items.Add(DialogText.Get("利用可能なプリンターがありません"))
                PrinterComboBox.SelectedIndex = 0
                PrinterComboBox.Enabled = False
                PrinterSettingsButton.Enabled = False
                PrintButton.Enabled = False
                Return
            End If

            Dim defaultPrinterName As String = Nothing
            ' Any exception while reading the default printer leaves the first printer selected.
            Try
                defaultPrinterName = (New PrinterSettings()).PrinterName
            Catch
            End Try

            Dim selectedIndex = 0
            If Not String.IsNullOrWhiteSpace(defaultPrinterName) Then
                Dim defaultIndex = PrinterComboBox.FindStringExact(defaultPrinterName)
                If defaultIndex >= 0 Then selectedIndex = defaultIndex
            End If
            PrinterComboBox.SelectedIndex = selectedIndex
        Finally
            suppressSettingEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Tolerance of 0.01 mm per side, compared width to width, so 210.004×297 matches 210×297 but
    ''' 297×210 does not.
    ''' </summary>
    Private Shared Function SamePaperSize(firstWidth As Double,
                                          firstHeight As Double,
                                          secondWidth As Double,
                                          secondHeight As Double) As Boolean
        Return Math.Abs(firstWidth - secondWidth) < 0.01 AndAlso
               Math.Abs(firstHeight - secondHeight) < 0.01
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank name, an invalid printer, or any exception while creating the
    ''' settings.
    ''' </summary>
    Private Function GetSelectedPrinterSettings() As PrinterSettings
        Dim printerName = SelectedPrinterName
        If String.IsNullOrWhiteSpace(printerName) Then
            Return Nothing
        End If

        Try
            Dim settings As New PrinterSettings() With {.PrinterName = printerName}
            If settings.IsValid Then Return settings
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the paper list and selects the first entry that matches the preferred size, else
    ''' the first entry, else -1 when the list is empty. Selection changes here are suppressed, so
    ''' callers must schedule any refresh themselves. Preview bounds are updated afterwards because
    ''' the aspect ratio may have changed.
    ''' </summary>
    Private Sub RefreshPaperSizeChoices(preferredWidthMillimeters As Double,
                                        preferredHeightMillimeters As Double)
        Dim previousSuppress = suppressSettingEvents
        suppressSettingEvents = True
        Try
            Dim paperSizes = PaperSizeCatalog.Build(
                GetSelectedPrinterSettings(),
                preferredWidthMillimeters,
                preferredHeightMillimeters)
            PageSizeComboBox.Items.Clear()
            For Each paperSize In paperSizes
                PageSizeComboBox.Items.Add(
                    New PrintPaperSizeChoice(
                        paperSize.Label,
                        paperSize.WidthMillimeters,
                        paperSize.HeightMillimeters))
            Next

            Dim selectedIndex = -1
            For index = 0 To PageSizeComboBox.Items.Count - 1
                Dim paperSize = TryCast(PageSizeComboBox.Items(index), PrintPaperSizeChoice)
                If paperSize IsNot Nothing AndAlso
                   SamePaperSize(
                        paperSize.WidthMillimeters,
                        paperSize.HeightMillimeters,
                        preferredWidthMillimeters,
                        preferredHeightMillimeters) Then
                    selectedIndex = index
                    Exit For
                End If
            Next
            If selectedIndex < 0 AndAlso PageSizeComboBox.Items.Count > 0 Then
                selectedIndex = 0
            End If
            PageSizeComboBox.SelectedIndex = selectedIndex
        Finally
            suppressSettingEvents = previousSuppress
        End Try
        UpdatePreviewPaperBounds()
    End Sub

    Private Sub UpdateOutputModeControls()
        Dim gdiIsSelected = UseGdiOutput
        GdiShadingCheckBox.Enabled = gdiIsSelected
        GdiBitmapCheckBox.Enabled = gdiIsSelected
    End Sub

    ''' <summary>
    ''' Shifts the current image by the pan made since it was rendered. Pixels = (current −
    ''' rendered) mm × picture size ÷ paper size. Example: 594 px across 297 mm is 2 px/mm, so 10 mm
    ''' of extra drag moves the content 20 px.
    ''' </summary>
    Private Sub UpdatePreviewContentOffset()
        If PreviewPictureBox Is Nothing Then Return

        Dim paperSizeChoice = SelectedPaperSize
        If paperSizeChoice Is Nothing OrElse
           paperSizeChoice.WidthMillimeters <= 0 OrElse
           paperSizeChoice.HeightMillimeters <= 0 Then
            PreviewPictureBox.ContentOffset = Point.Empty
            Return
        End If

        Dim contentOffsetMillimeters = New PointF(
            previewOffsetMillimetersValue.X - renderedPreviewOffsetMillimetersValue.X,
            previewOffsetMillimetersValue.Y - renderedPreviewOffsetMillimetersValue.Y)
        PreviewPictureBox.ContentOffset = New Point(
            CInt(contentOffsetMillimeters.X * PreviewPictureBox.ClientSize.Width / paperSizeChoice.WidthMillimeters),
            CInt(contentOffsetMillimeters.Y * PreviewPictureBox.ClientSize.Height / paperSizeChoice.HeightMillimeters))
    End Sub

    Private Sub OnPreviewMouseDown(sender As Object, e As MouseEventArgs)
        ' Only a left-button press on an existing image starts a drag. Capturing the mouse keeps
        ' moves outside the box tracked.
        If e.Button <> MouseButtons.Left OrElse previewImage Is Nothing Then Return

        previewDragging = True
        previewDragStart = e.Location
        previewDragStartOffset = previewOffsetMillimetersValue
        PreviewPictureBox.Capture = True
        PreviewPictureBox.Cursor = Cursors.SizeAll
    End Sub

    ''' <summary>
    ''' Converts the pixel distance from the drag start into millimeters and adds it to the offset
    ''' saved at the start, rather than adding per move, so rounding does not accumulate. Example:
    ''' 594 px for 297 mm wide, a 30 px move adds 15 mm.
    ''' </summary>
    Private Sub OnPreviewMouseMove(sender As Object, e As MouseEventArgs)
        If Not previewDragging Then Return

        Dim paperSize = SelectedPaperSize
        If paperSize Is Nothing Then Return

        Dim pictureWidth = Math.Max(1, PreviewPictureBox.ClientSize.Width)
        Dim pictureHeight = Math.Max(1, PreviewPictureBox.ClientSize.Height)
        previewOffsetMillimetersValue = New PointF(
            previewDragStartOffset.X +
            CType((e.X - previewDragStart.X) * paperSize.WidthMillimeters / pictureWidth, Single),
            previewDragStartOffset.Y +
            CType((e.Y - previewDragStart.Y) * paperSize.HeightMillimeters / pictureHeight, Single))
        UpdatePreviewContentOffset()
    End Sub

    Private Sub OnPreviewMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        FinishPreviewDrag()
    End Sub

    Private Sub OnPreviewMouseCaptureChanged(sender As Object, e As EventArgs)
        ' Losing capture, not only releasing the button, also ends a drag.
        If Not PreviewPictureBox.Capture Then FinishPreviewDrag()
    End Sub

    ''' <summary>
    ''' The drag flag is cleared before Capture is released, because releasing capture raises
    ''' MouseCaptureChanged and re-enters this method. The second call then returns early. A render
    ''' is scheduled only if the pan differs from the rendered offset by at least 0.0001 mm.
    ''' </summary>
    Private Sub FinishPreviewDrag()
        Dim draggingWasActive = previewDragging
        previewDragging = False
        PreviewPictureBox.Capture = False
        PreviewPictureBox.Cursor = Cursors.Hand
        If Not draggingWasActive Then Return
        If Math.Abs(previewOffsetMillimetersValue.X - renderedPreviewOffsetMillimetersValue.X) >= 0.0001F OrElse
           Math.Abs(previewOffsetMillimetersValue.Y - renderedPreviewOffsetMillimetersValue.Y) >= 0.0001F Then
            SchedulePreviewRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Double-click returns the content to its unpanned position and re-renders it.
    ''' </summary>
    Private Sub OnPreviewDoubleClick(sender As Object, e As EventArgs)
        ResetPreviewOffset()
        SchedulePreviewRefresh()
    End Sub

    ''' <summary>
    ''' Clears both the current and the rendered offset so the displayed content offset drops back
    ''' to zero.
    ''' </summary>
    Private Sub ResetPreviewOffset()
        previewDragging = False
        previewOffsetMillimetersValue = PointF.Empty
        renderedPreviewOffsetMillimetersValue = PointF.Empty
        If PreviewPictureBox IsNot Nothing Then
            PreviewPictureBox.Capture = False
            PreviewPictureBox.ContentOffset = Point.Empty
        End If
    End Sub

    ''' <summary>
    ''' Shared handler for every setting that affects the preview. Each specific action below runs
    ''' before the final scheduled refresh, and all of it is skipped while events are suppressed.
    ''' </summary>
    Private Sub OnAnySettingChanged(sender As Object, e As EventArgs) _
        Handles OutputViewComboBox.SelectedIndexChanged,
                PrintScaleComboBox.SelectedIndexChanged,
                PageSizeComboBox.SelectedIndexChanged,
                PrinterComboBox.SelectedIndexChanged,
                ColorOutputComboBox.SelectedIndexChanged,
                GdiShadingCheckBox.CheckedChanged,
                GdiBitmapCheckBox.CheckedChanged,
                UseDisplayOrderCheckBox.CheckedChanged
        If suppressSettingEvents Then Return

        ' A scale selection whose text differs from the preset label means typing is in progress.
        ' Such input is committed only on Enter or validation, so no refresh happens here.
        If ReferenceEquals(sender, PrintScaleComboBox) Then
            Dim selectedScale = TryCast(PrintScaleComboBox.SelectedItem, PrintScaleChoice)
            If selectedScale Is Nothing OrElse
               Not String.Equals(PrintScaleComboBox.Text, selectedScale.Label, StringComparison.Ordinal) Then
                Return
            End If

            lastValidScaleText = selectedScale.Label
            lastValidScaleDenominator = selectedScale.Denominator
            SetStatus(String.Empty)
        End If
        ' A pan made for one view or paper does not carry over, so changing either resets it.
        If ReferenceEquals(sender, OutputViewComboBox) OrElse
           ReferenceEquals(sender, PageSizeComboBox) Then
            ResetPreviewOffset()
        End If
        ' A different printer may offer different paper sizes, so the list is rebuilt while
        ' keeping the current size when possible.
        If ReferenceEquals(sender, PrinterComboBox) Then
            Dim selectedSize = SelectedPaperSize
            RefreshPaperSizeChoices(
                If(selectedSize Is Nothing, 297, selectedSize.WidthMillimeters),
                If(selectedSize Is Nothing, 210, selectedSize.HeightMillimeters))
        End If
        If ReferenceEquals(sender, PageSizeComboBox) Then
            UpdatePreviewPaperBounds()
        End If
        SchedulePreviewRefresh()
    End Sub

    ''' <summary>
    ''' Enter commits the typed scale. SuppressKeyPress stops it from also being passed on as a key
    ''' press.
    ''' </summary>
    Private Sub PrintScaleComboBox_KeyDown(sender As Object, e As KeyEventArgs) _
        Handles PrintScaleComboBox.KeyDown
        If e.KeyCode <> Keys.Enter Then Return

        e.SuppressKeyPress = True
        e.Handled = True
        CommitPrintScaleText()
    End Sub

    Private Sub PrintScaleComboBox_Validated(sender As Object, e As EventArgs) _
        Handles PrintScaleComboBox.Validated
        CommitPrintScaleText()
    End Sub

    ''' <summary>
    ''' Returns True when nothing needs committing (suppressed, disabled, or an unchanged preset).
    ''' Invalid text is reverted to the last valid text, the caret goes to the end, a format hint is
    ''' shown and False is returned. Valid text is normalized and recorded, and a refresh is
    ''' scheduled. Example: " 1 ： 50" becomes "1:50" with denominator 50.
    ''' </summary>
    Private Function CommitPrintScaleText() As Boolean
        If suppressSettingEvents OrElse Not PrintScaleComboBox.Enabled Then Return True

        Dim selectedScale = TryCast(PrintScaleComboBox.SelectedItem, PrintScaleChoice)
        If selectedScale IsNot Nothing AndAlso
           String.Equals(PrintScaleComboBox.Text, selectedScale.Label, StringComparison.Ordinal) Then
            lastValidScaleText = selectedScale.Label
            lastValidScaleDenominator = selectedScale.Denominator
            Return True
        End If

        Dim denominator As Double
        Dim normalizedText As String = Nothing
        If Not TryParsePrintScale(PrintScaleComboBox.Text, denominator, normalizedText) Then
            suppressSettingEvents = True
            Try
                PrintScaleComboBox.Text = lastValidScaleText
                PrintScaleComboBox.SelectionStart = PrintScaleComboBox.Text.Length
            Finally
                suppressSettingEvents = False
            End Try
            SetStatus(DialogText.Get("印刷尺度は「1:3」または「2:1」の形式で入力してください。"))
            Return False
        End If

        suppressSettingEvents = True
        Try
            PrintScaleComboBox.Text = normalizedText
            PrintScaleComboBox.SelectionStart = PrintScaleComboBox.Text.Length
        Finally
            suppressSettingEvents = False
        End Try
        lastValidScaleText = normalizedText
        lastValidScaleDenominator = denominator
        SetStatus(String.Empty)
        SchedulePreviewRefresh()
        Return True
    End Function

    ''' <summary>
    ''' The fit-to-paper label yields denominator 0. Otherwise full-width colons become ":" and
    ''' ASCII and full-width spaces are removed. A single number n means 1:n; "a:b" gives an
    ''' effective denominator of b/a, so "2:1" gives 0.5. More than one colon fails. The normalized
    ''' text uses the current culture with up to eight decimals.
    ''' </summary>
    Private Shared Function TryParsePrintScale(text As String,
                                               ByRef effectiveDenominator As Double,
                                               ByRef normalizedText As String) As Boolean
        effectiveDenominator = 0
        normalizedText = Nothing

        Dim trimmed = If(text, String.Empty).Trim()
        If String.Equals(trimmed, FitToPaperScaleLabel, StringComparison.Ordinal) Then
            normalizedText = FitToPaperScaleLabel
            Return True
        End If

        trimmed = trimmed _
            .Replace("："c, ":"c) _
            .Replace(" ", String.Empty) _
            .Replace("　", String.Empty)

        Dim numerator As Double = 1
        Dim denominator As Double
        Dim parts = trimmed.Split(":"c)
        If parts.Length = 1 Then
            If Not TryParsePositiveScaleNumber(parts(0), denominator) Then Return False
        ElseIf parts.Length = 2 Then
            If Not TryParsePositiveScaleNumber(parts(0), numerator) OrElse
               Not TryParsePositiveScaleNumber(parts(1), denominator) Then Return False
        Else
            Return False
        End If

        effectiveDenominator = denominator / numerator
        If effectiveDenominator <= 0 OrElse
           Double.IsNaN(effectiveDenominator) OrElse
           Double.IsInfinity(effectiveDenominator) Then Return False

        normalizedText = String.Format(
            CultureInfo.CurrentCulture,
            "{0}:{1}",
            numerator.ToString("0.########", CultureInfo.CurrentCulture),
            denominator.ToString("0.########", CultureInfo.CurrentCulture))
        Return True
    End Function

    ''' <summary>
    ''' Tries the current culture first and then invariant, so "2.5" is accepted where the comma is
    ''' the decimal separator. NumberStyles.Float also allows exponents such as "1e2". Zero,
    ''' negatives, NaN and infinity are rejected.
    ''' </summary>
    Private Shared Function TryParsePositiveScaleNumber(text As String, ByRef value As Double) As Boolean
        If Not Double.TryParse(
            text,
            NumberStyles.Float,
            CultureInfo.CurrentCulture,
            value) AndAlso
           Not Double.TryParse(
                text,
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                value) Then
            Return False
        End If

        Return value > 0 AndAlso
               Not Double.IsNaN(value) AndAlso
               Not Double.IsInfinity(value)
    End Function

    Private Sub OutputModeComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles OutputModeComboBox.SelectedIndexChanged
        ' Runs even while suppressed so the GDI check boxes always follow the mode; only the
        ' refresh is suppressed.
        UpdateOutputModeControls()
        If Not suppressSettingEvents Then
            SchedulePreviewRefresh()
        End If
    End Sub

    Private Sub SchedulePreviewRefresh()
        ' Stop then Start restarts the countdown, so each new change postpones the refresh.
        previewTimer.Stop()
        previewTimer.Start()
    End Sub

    Private Sub OnPreviewTimerTick(sender As Object, e As EventArgs)
        ' Stopped first so each scheduled refresh fires exactly once.
        previewTimer.Stop()
        RaiseEvent PreviewRefreshRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub OnPreviewHostSizeChanged(sender As Object, e As EventArgs)
        UpdatePreviewPaperBounds()
        ' The bounds always follow the panel. A re-render is requested only when the control has a
        ' positive size and there is a view to render.
        If Width <= 0 OrElse Height <= 0 OrElse OutputViewComboBox.Items.Count = 0 Then Return
        SchedulePreviewRefresh()
    End Sub

    Private Sub PreviewRefreshButton_Click(sender As Object, e As EventArgs) _
        Handles PreviewRefreshButton.Click
        ' A manual refresh raises the event at once and cancels any pending tick, so it does not
        ' fire twice.
        previewTimer.Stop()
        RaiseEvent PreviewRefreshRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As EventArgs) _
        Handles PrintButton.Click
        RaiseEvent PrintRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub PrinterSettingsButton_Click(sender As Object, e As EventArgs) _
        Handles PrinterSettingsButton.Click
        RaiseEvent PrinterPropertiesRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Releases the timer and the owned preview image; the field is cleared so it cannot be reused
    ''' after disposal.
    ''' </summary>
    Private Sub OnFilePrintViewDisposed(sender As Object, e As EventArgs)
        previewTimer.Stop()
        previewTimer.Dispose()
        If previewImage IsNot Nothing Then previewImage.Dispose()
        previewImage = Nothing
    End Sub

    ''' <summary>
    ''' Scale preset entry; ToString returns the label, which is also the text compared ordinally
    ''' against the combo box text.
    ''' </summary>
    Private NotInheritable Class PrintScaleChoice
        Public Sub New(label As String, denominator As Double)
            Me.Label = label
            Me.Denominator = denominator
        End Sub

        Public ReadOnly Property Label As String
        Public ReadOnly Property Denominator As Double

        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class

    Private Shared ReadOnly Property FitToPaperScaleLabel As String
        Get
            Return DialogText.Get("用紙に合わせる")
        End Get
    End Property

    ''' <summary>
    ''' Debounce timer shared by SchedulePreviewRefresh, the tick handler and the manual refresh
    ''' button.
    ''' </summary>
    Private ReadOnly previewTimer As New Timer()
    ''' <summary>
    ''' Set around programmatic control changes so that change handlers return without scheduling
    ''' refreshes.
    ''' </summary>
    Private suppressSettingEvents As Boolean
    ''' <summary>
    ''' Image currently shown, owned by this control and disposed when it is replaced or on
    ''' disposal.
    ''' </summary>
    Private previewImage As Image
    ''' <summary>
    ''' Current pan in paper millimeters, exposed to the host as PreviewOffsetMillimeters.
    ''' </summary>
    Private previewOffsetMillimetersValue As PointF
    ''' <summary>
    ''' Pan the displayed image was rendered with; the difference from the current pan is drawn as a
    ''' pixel content offset.
    ''' </summary>
    Private renderedPreviewOffsetMillimetersValue As PointF
    ''' <summary>
    ''' Mouse position and pan at drag start, used to compute absolute offsets during a drag.
    ''' </summary>
    Private previewDragStart As Point
    Private previewDragStartOffset As PointF
    Private previewDragging As Boolean
    ''' <summary>
    ''' Last committed scale, starting as fit-to-paper with denominator 0, used to restore invalid
    ''' input and as the ScaleDenominator fallback.
    ''' </summary>
    Private lastValidScaleText As String = FitToPaperScaleLabel
    Private lastValidScaleDenominator As Double
    Private printAvailable As Boolean = True

End Class
