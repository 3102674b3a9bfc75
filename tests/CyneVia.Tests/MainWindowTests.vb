Imports System.Threading
Imports CyneVia

''' <summary>The main window under a display (Xvfb): it starts on the file screen and writes its size when it closes.</summary>
Public Class MainWindowTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub The_main_window_starts_on_the_file_screen_and_closing_writes_its_size()
        Dim window = UiThread.Run(
            Function()
                Dim created As New fmMain()
                created.Show()
                Return created
            End Function)
        Dim fileScreenShown = False
        Dim deadline = Date.UtcNow.AddSeconds(90)
        Do Until fileScreenShown OrElse Date.UtcNow > deadline
            Thread.Sleep(200)
            fileScreenShown = UiThread.Run(
                Function()
                    ' The window reads the process command line: under the test runner its first argument is the
                    ' test assembly, which it tries to open as a drawing and reports that it can't.
                    For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot window).ToList()
                        other.Close()
                    Next
                    ' The file screen is shown at the end of loading (ShowFileScreen: MENU_TYPE 1, drawing hidden).
                    Return window.Visible AndAlso window.FIlePanel.Visible AndAlso Not window.DrawPanel.Visible AndAlso
                           MdGlobal.MENU_TYPE = 1 AndAlso MdGlobal.myFrame IsNot Nothing
                End Function)
        Loop
        ' The header's buttons stand clear of the plan's notice, which reads whole.
        Dim noticeCovered = UiThread.Run(Function() {window.btn_help, window.btn_support, window.btn_about}.Any(Function(b) b.Bounds.IntersectsWith(window.LA_LICENCE2.Bounds)))
        Dim closed As New ManualResetEventSlim()
        UiThread.Run(
            Sub()
                AddHandler window.FormClosed, Sub() closed.Set()
                window.Bounds = New Drawing.Rectangle(30, 40, 1010, 710)
                window.Close()
            End Sub)
        Assert.True(fileScreenShown)
        Assert.False(noticeCovered)
        Assert.True(closed.Wait(TimeSpan.FromSeconds(60)))
        ' The program's own ini path (under the test profile's roaming folder).
        Dim ini = MdGlobal.G_INIFILE
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ini)
        Assert.Equal(1010, cIniFile.GetINIInt("SYSTEM", "WIDTH", ini))
        Assert.Equal(710, cIniFile.GetINIInt("SYSTEM", "HEIGHT", ini))
    End Sub

    ' a new drawing's empty view shows the origin with the area to its right and above it: a line (0,0)-(200,100) lies on
    ' the canvas without a pan or a zoom
    <Fact>
    Public Sub A_new_drawing_shows_the_origin_with_the_area_right_of_and_above_it()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim onCanvas = UiThread.Run(Function() {New RalveLin.GeoPoint(0, 0, 0), New RalveLin.GeoPoint(200, 100, 0)}.All(
                Function(p) window.CadCanvas1.ClientRectangle.Contains(Drawing.Point.Round(MdGlobal.myFrame.ActiveView.Projection.ProjectF(p)))))
            Assert.True(onCanvas)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ' an empty drawing opens with the view it was saved with, also after the window was resized on the file screen (the
    ' canvas then gets its size while the drawing is shown, before it has painted)
    <Fact>
    Public Sub An_empty_drawing_opened_after_resizing_the_file_screen_keeps_its_saved_view()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".jdc")
        Dim saved = RalveLin.Project.CreateSimpleProject()
        saved.GetProjectedModel().Projection.SetPlacement(2, 50, 70)
        Assert.True(saved.WriteToFile(file))
        Dim window = UiThread.StartOnFileScreen()
        Try
            Dim placement = UiThread.Run(
                Function()
                    window.Size = New Drawing.Size(1200, 800)
                    GetType(fmMain).GetMethod("OpenDocumentFromFileScreen", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(window, {file})
                    Dim f, x, y As Double
                    MdGlobal.myFrame.ActiveView.Projection.GetPlacement(f, x, y)
                    Return {f, x, y}
                End Function)
            Assert.Equal({2.0, 50.0, 70.0}, placement)
        Finally
            UiThread.CloseAll()
            IO.File.Delete(file)
        End Try
    End Sub

End Class
