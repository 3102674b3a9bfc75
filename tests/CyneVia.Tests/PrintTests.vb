' Drives the main window's file print view on the shared UI thread, reaching its private methods
' and fields through reflection. With no printer installed, one test checks that the preview still
' renders and that printing ends in one traced "[IxviTo Print]" refusal, whose message box a timer
' closes. Another checks that a 297 by 210 layout is listed and offered as landscape A4. The two
' printing tests need a cups-pdf queue and pdftoppm, which PdfQueue looks for, and return without
' asserting when either is absent. PrintedPage prints through that queue, rasterises the new PDF
' and requires its dark bounds to match the preview's within 1 % of the page.
Imports System.Reflection
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>The file screen's print view: on a machine with no printer (no CUPS queue), and with a queue that writes PDF files.</summary>
Public Class PrintTests

    ''' <summary>
    ''' Binding flags for the private instance members of fmMain and FilePrintView that the tests
    ''' call or read.
    ''' </summary>
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Sub New()
        ' Reading the folder runs TestProfile's initialiser, which points XDG_CONFIG_HOME,
        ' XDG_DATA_HOME and HOME at a temporary root before any window starts.
        Dim unused = TestProfile.Folder
    End Sub

    ''' <summary>Keeps the lines the program traces.</summary>
    Private NotInheritable Class Lines
        Inherits Diagnostics.TraceListener
        ''' <summary>
        ''' Write and WriteLine each add their message as a separate entry, so a traced line is
        ''' matched as one whole string.
        ''' </summary>
        Public ReadOnly Written As New List(Of String)()
        Public Overrides Sub Write(message As String)
            Written.Add(message)
        End Sub
        Public Overrides Sub WriteLine(message As String)
            Written.Add(message)
        End Sub
    End Class

    <Fact>
    Public Sub With_no_printer_the_preview_shows_the_page_and_printing_ends_in_the_programs_own_refusal()
        ' The test only means something on a machine without printers, so with any installed
        ' printer it returns and passes.
        If Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0 Then Return
        Dim window = UiThread.StartOnNewDrawing()
        Dim traced As New Lines()
        Try
            Dim view = UiThread.Run(
                Function()
                    ' The line is added inside an undo frame, so the sheet has something to draw
                    ' in the preview.
                    Using MdGlobal.myFrame.Project.Undo.UndoFrame
                        MdGlobal.myFrame.Project.GetActiveModel().Add(Line.TwoPoints(New GeoPoint(0, 0, 0), New GeoPoint(100, 50, 0)))
                    End Using
                    GetType(fmMain).GetMethod("ShowFilePrintPage", Flags).Invoke(window, Nothing)
                    GetType(fmMain).GetMethod("OnFilePrintPreviewRequested", Flags).Invoke(window, {window, EventArgs.Empty})
                    Return DirectCast(GetType(fmMain).GetField("filePrintView", Flags).GetValue(window), FilePrintView)
                End Function)
            ' A preview bitmap must exist even though no printer can be used.
            Assert.NotNull(GetType(FilePrintView).GetField("previewImage", Flags).GetValue(view))

            ' The listener is attached only after the preview is made, so only traces from
            ' printing are collected.
            Diagnostics.Trace.Listeners.Add(traced)
            PressPrint(window, view)

            ' Exactly one traced line may carry the print prefix, and it must start with the
            ' exception type and the program's localised refusal text.
            Dim refusal = Assert.Single(traced.Written, Function(line) line.StartsWith("[IxviTo Print] ", StringComparison.Ordinal))
            Assert.StartsWith("[IxviTo Print] System.InvalidOperationException: " & RalveLin.UserInterface.DialogText.Get("選択したプリンターを使用できません。"), refusal)
        Finally
            ' Trace.Listeners is process-wide, so the listener is removed to keep it from
            ' collecting lines from later tests.
            Diagnostics.Trace.Listeners.Remove(traced)
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub The_print_page_lists_a_layout_and_offers_its_297_by_210_paper_as_A4_landscape()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim shown = UiThread.Run(
                Function()
                    ' a layout as layout.create makes it: in the project, its view attached to the frame and shown
                    Dim project = MdGlobal.myFrame.Project
                    ' A landscape sheet, 297 mm wide and 210 mm high, added to the project and
                    ' shown as the active view before the print page opens.
                    Dim layout As New Layout(project) With {.Name = "Sheet", .PaperWidth = 297, .PaperHeight = 210}
                    project.AddLayout(layout)
                    Dim layoutView As New LayoutView(layout, project)
                    MdGlobal.myFrame.AddView(layoutView)
                    MdGlobal.myFrame.ActiveView = layoutView
                    GetType(fmMain).GetMethod("ShowFilePrintPage", Flags).Invoke(window, Nothing)
                    Dim view = DirectCast(GetType(fmMain).GetField("filePrintView", Flags).GetValue(window), FilePrintView)
                    Return (view.OutputViewComboBox.Text, view.SelectedPaperSize)
                End Function)
            Assert.Equal("Sheet", shown.Item1)
            Dim paper = shown.Item2
            ' The label is "A4 " followed by the localised word for landscape, and the size keeps
            ' width 297 before height 210.
            Assert.Equal("A4 " & RalveLin.UserInterface.DialogText.Get("横"), paper.Label)
            Assert.Equal({297.0, 210.0}, {paper.WidthMillimeters, paper.HeightMillimeters})
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ''' <summary>The print button; a refusal's message box is closed by a timer while it is modal.</summary>
    Private Shared Sub PressPrint(window As fmMain, view As FilePrintView)
        UiThread.Run(
            Sub()
                ' OnFilePrintRequested blocks inside the refusal's modal loop, which still pumps
                ' messages, so this UI-thread timer ticks there every 100 ms and closes the first
                ' modal form it finds.
                Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                        ' Until a modal form is open, the timer just keeps ticking.
                        If box Is Nothing Then Return
                        timer.Stop()
                        box.Close()
                    End Sub
                timer.Start()
                GetType(fmMain).GetMethod("OnFilePrintRequested", Flags).Invoke(window, {view, EventArgs.Empty})
                ' Disposing after the call returns also stops the timer when printing succeeded
                ' and no box ever appeared.
                timer.Dispose()
            End Sub)
    End Sub

    <Fact>
    Public Sub A_model_view_printed_at_1_to_1_on_A4_reaches_the_page_where_the_preview_shows_it_at_its_real_size()
        Dim queue = PdfQueue()
        If queue Is Nothing Then Return
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim view = UiThread.Run(
                Function()
                    Using MdGlobal.myFrame.Project.Undo.UndoFrame
                        MdGlobal.myFrame.Project.GetActiveModel().Add(Line.TwoPoints(New GeoPoint(0, 0, 0), New GeoPoint(100, 0, 0)))
                    End Using
                    Dim printView = ShowPrintView(window, queue)
                    ' Portrait A4, 210 by 297 mm, is chosen before the scale combo box is set to
                    ' 1:1.
                    printView.SelectPaperSize(210, 297)
                    DirectCast(GetType(FilePrintView).GetProperty("PrintScaleComboBox", Flags).GetValue(printView), ComboBox).Text = "1:1"
                    Return printView
                End Function)
            Dim page = PrintedPage(window, view, queue)
            ' At 1:1 a 100 mm line covers 100/210 ≈ 0.476 of the portrait page width, and 0.476 ×
            ' 210 gives back 100 mm, allowed ±0.5 mm.
            Assert.InRange(page.Width * 210, 99.5, 100.5)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_layout_made_through_the_automation_shows_its_preview_and_prints_its_sheet()
        Dim queue = PdfQueue()
        If queue Is Nothing Then Return
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' A landscape sheet (A4 横) with a 100 mm line 30 mm above its lower edge, reaching past the portrait width.
            Dim api = DirectCast(GetType(fmMain).GetField("customizationApi", Flags).GetValue(window), Automation.CadApiService)
            ' layout.create makes the sheet with one line from x 155 to x 255 at y 30, and
            ' layout.activate then makes it the active view.
            For Each operation In {Tuple.Create("layout.create", "{""name"":""Sheet"",""width"":297,""height"":210,""views"":[],""dimensions"":[],""objects"":[{""line"":{""start"":{""x"":155,""y"":30,""z"":0},""end"":{""x"":255,""y"":30,""z"":0}}}]}"),
                                   Tuple.Create("layout.activate", "{""name"":""Sheet""}")}
                ' The document is fetched again for each operation, so each request carries the
                ' current Id and Revision, and each request gets its own new GUID.
                Dim document = api.GetDocumentAsync().Result
                api.ExecuteOperationAsync(New Api.OperationRequest(document.Id, document.Revision, Guid.NewGuid().ToString("D"), operation.Item1, System.Text.Json.JsonDocument.Parse(operation.Item2).RootElement)).Wait()
            Next
            Dim view = UiThread.Run(Function() ShowPrintView(window, queue))
            Dim page = PrintedPage(window, view, queue)
            ' The line's left end is at 155 mm on the 297 mm wide sheet, so the page's left
            ' fraction times 297 must come to about 155.
            Assert.InRange(page.Left * 297, 154.5, 155.5)
            Assert.InRange((page.Top + page.Bottom) / 2 * 210, 179, 181)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ''' <summary>
    ''' A CUPS queue that writes PDF files (cups-pdf, as the README sets it up) and the folder they land in: ~/PDF of the
    ''' user (the account's home, not $HOME); Nothing without one, or without pdftoppm to read its pages.
    ''' </summary>
    Private Shared Function PdfQueue() As Tuple(Of String, String)
        ' lpstat -v prints "device for <queue>: <uri>" lines, and the first one whose URI uses the
        ' cups-pdf backend is taken.
        Dim device = Tool("lpstat", "-v")?.Split(ChrW(10)).FirstOrDefault(Function(l) l.StartsWith("device for ") AndAlso l.Contains(": cups-pdf:"))
        ' The account's line in /etc/passwd supplies the home directory, so a HOME changed by
        ' TestProfile does not matter.
        Dim account = File.ReadLines("/etc/passwd").FirstOrDefault(Function(l) l.StartsWith(Environment.UserName & ":"))
        If device Is Nothing OrElse account Is Nothing OrElse Tool("pdftoppm", "-v") Is Nothing Then Return Nothing
        ' "device for " is 11 characters, so "device for PDF: cups-pdf:/" gives the queue "PDF";
        ' passwd field 5 (zero-based) is the home directory, and "PDF" is appended to it.
        Return Tuple.Create(device.Substring(11, device.IndexOf(": ") - 11), IO.Path.Combine(account.Split(":"c)(5), "PDF"))
    End Function

    Private Shared Function Tool(name As String, arguments As String) As String
        Try
            Using process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(name, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                Dim output = process.StandardOutput.ReadToEnd()
                process.WaitForExit()
                ' A nonzero exit gives Nothing, as does a missing executable through the
                ' Win32Exception, so callers test only for Nothing.
                Return If(process.ExitCode = 0, output, Nothing)
            End Using
        Catch ex As ComponentModel.Win32Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The file screen's print view on the active view, with the queue chosen, in a window of a usual size.</summary>
    Private Shared Function ShowPrintView(window As fmMain, queue As Tuple(Of String, String)) As FilePrintView
        ' A fixed window size gives the preview the same layout every run.
        window.Bounds = New Drawing.Rectangle(0, 0, 1580, 960)
        GetType(fmMain).GetMethod("ShowFilePrintPage", Flags).Invoke(window, Nothing)
        Dim view = DirectCast(GetType(fmMain).GetField("filePrintView", Flags).GetValue(window), FilePrintView)
        view.SelectPrinter(queue.Item1)
        Return view
    End Function

    ''' <summary>
    ''' Makes the preview, prints with the print button and reads the page that reached the queue at 254 dpi. The drawing
    ''' on it stands where the preview shows it; returns its bounds as fractions of the page.
    ''' </summary>
    Private Shared Function PrintedPage(window As fmMain, view As FilePrintView, queue As Tuple(Of String, String)) As Drawing.RectangleF
        Dim preview = UiThread.Run(
            Function()
                GetType(fmMain).GetMethod("OnFilePrintPreviewRequested", Flags).Invoke(window, {window, EventArgs.Empty})
                Return DarkBounds(DirectCast(GetType(FilePrintView).GetField("previewImage", Flags).GetValue(view), Drawing.Bitmap))
            End Function)
        ' PDFs already in the folder are recorded first, so only a file produced by this print
        ' counts.
        Dim before = If(Directory.Exists(queue.Item2), Directory.GetFiles(queue.Item2, "*.pdf"), {})
        PressPrint(window, view)
        Dim rendered = IO.Path.Combine(TestProfile.NewFolder(), "page")
        ' The folder is polled every 500 ms for up to 60 s, and the assertion fails once the
        ' deadline passes without a converted page.
        Dim deadline = Date.UtcNow.AddSeconds(60)
        Do
            Threading.Thread.Sleep(500)
            Dim printed = If(Directory.Exists(queue.Item2), Directory.GetFiles(queue.Item2, "*.pdf").Except(before).FirstOrDefault(), Nothing)
            ' pdftoppm -singlefile writes rendered & ".png" at 254 dpi, which is 10 px per mm. The
            ' loop exits only after a successful conversion, so a PDF that cannot be read yet is
            ' retried on the next poll, and it is deleted once converted.
            If printed IsNot Nothing AndAlso Tool("pdftoppm", "-r 254 -png -singlefile """ & printed & """ """ & rendered & """") IsNot Nothing Then File.Delete(printed) : Exit Do
            Assert.True(Date.UtcNow < deadline, "No page reached " & queue.Item2)
        Loop
        Using page As New Drawing.Bitmap(rendered & ".png")
            Dim result = DarkBounds(page)
            ' Each edge of the printed drawing must lie within 0.01 of the page, measured as a
            ' fraction, of the same edge in the preview.
            For Each difference In {result.Left - preview.Left, result.Top - preview.Top, result.Right - preview.Right, result.Bottom - preview.Bottom}
                Assert.InRange(difference, -0.01F, 0.01F)
            Next
            Return result
        End Using
    End Function

    ''' <summary>The bounds of the grey and black pixels at least 2 % inside the edges (not a sheet's outline), as fractions.</summary>
    Private Shared Function DarkBounds(image As Drawing.Bitmap) As Drawing.RectangleF
        Dim data = image.LockBits(New Drawing.Rectangle(0, 0, image.Width, image.Height), Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
        ' The pixels are copied as 32-bit ARGB integers, so the low byte of each is the blue
        ' channel.
        Dim pixels(image.Width * image.Height - 1) As Integer
        Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
        image.UnlockBits(data)
        Dim left = 1.0, top = 1.0, right = 0.0, bottom = 0.0
        For index = 0 To pixels.Length - 1
            ' x and y are pixel centres as fractions of width and height; on a 2100 px wide page,
            ' pixel 0 gives 0.5/2100.
            Dim x = (index Mod image.Width + 0.5) / image.Width, y = (index \ image.Width + 0.5) / image.Height
            ' A pixel counts as dark only when its blue value is below 200 and it lies inside the
            ' 2 % margin, which is 42 px on a 2100 px page.
            If (pixels(index) And &HFF) >= 200 OrElse Math.Min(x, y) < 0.02 OrElse Math.Max(x, y) > 0.98 Then Continue For
            left = Math.Min(left, x) : right = Math.Max(right, x) : top = Math.Min(top, y) : bottom = Math.Max(bottom, y)
        Next
        ' With no dark pixel, left stays 1 and right stays 0.
        Return Drawing.RectangleF.FromLTRB(CSng(left), CSng(top), CSng(right), CSng(bottom))
    End Function

End Class
