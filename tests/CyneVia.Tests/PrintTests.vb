Imports System.Reflection
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>The file screen's print view on a drawing with a line, on a machine with no printer (no CUPS queue).</summary>
Public Class PrintTests

    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    ''' <summary>Keeps the lines the program traces.</summary>
    Private NotInheritable Class Lines
        Inherits Diagnostics.TraceListener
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
        If Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0 Then Return
        Dim window = UiThread.StartOnNewDrawing()
        Dim traced As New Lines()
        Try
            Dim view = UiThread.Run(
                Function()
                    Using MdGlobal.myFrame.Project.Undo.UndoFrame
                        MdGlobal.myFrame.Project.GetActiveModel().Add(Line.TwoPoints(New GeoPoint(0, 0, 0), New GeoPoint(100, 50, 0)))
                    End Using
                    GetType(fmMain).GetMethod("ShowFilePrintPage", Flags).Invoke(window, Nothing)
                    GetType(fmMain).GetMethod("OnFilePrintPreviewRequested", Flags).Invoke(window, {window, EventArgs.Empty})
                    Return DirectCast(GetType(fmMain).GetField("filePrintView", Flags).GetValue(window), FilePrintView)
                End Function)
            Assert.NotNull(GetType(FilePrintView).GetField("previewImage", Flags).GetValue(view))

            ' The print button; the refusal's message box is closed by a timer while it is modal.
            Diagnostics.Trace.Listeners.Add(traced)
            UiThread.Run(
                Sub()
                    Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                            If box Is Nothing Then Return
                            timer.Stop()
                            box.Close()
                        End Sub
                    timer.Start()
                    GetType(fmMain).GetMethod("OnFilePrintRequested", Flags).Invoke(window, {view, EventArgs.Empty})
                    timer.Dispose()
                End Sub)

            Dim refusal = Assert.Single(traced.Written, Function(line) line.StartsWith("[IxviTo Print] ", StringComparison.Ordinal))
            Assert.StartsWith("[IxviTo Print] System.InvalidOperationException: " & RalveLin.UserInterface.DialogText.Get("選択したプリンターを使用できません。"), refusal)
        Finally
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
            Assert.Equal("A4 " & RalveLin.UserInterface.DialogText.Get("横"), paper.Label)
            Assert.Equal({297.0, 210.0}, {paper.WidthMillimeters, paper.HeightMillimeters})
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
