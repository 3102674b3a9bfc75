' Tests the main window's status bar. ST_LA3 shows the running command's prompt text from the
' string table, and it moves from the start-point prompt to the end-point prompt after one click.
' ST_LA4 shows "X=…  Y=…  Z=…" for the point under the cursor in each pane of the standard
' four-view layout, within one device pixel's worth of world units.
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>The status bar of the main window prompts for the current input of a command in words (the string table's) and shows the cursor's coordinates.</summary>
Public Class StatusPromptTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub The_line_command_prompts_for_its_start_point_and_then_for_its_end_point()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' The two-point line command starts directly through the frame, with no menu click.
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Constr.Line.TwoPoints"))
            Assert.Equal("始点を指定してください", UiThread.Run(Function() window.ST_LA3.Text))
            UiThread.Run(
                Sub()
                    Dim view = MdGlobal.myFrame.ActiveView
                    ' The world point (10, 10, 0) is projected to window pixels and rounded, then
                    ' a move, press and release there enter the start point.
                    Dim screen = view.Projection.WorldToWindow(New GeoPoint(10, 10, 0))
                    Dim x = CInt(Math.Round(screen.x)), y = CInt(Math.Round(screen.y))
                    view.OnMouseMove(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.None, 0, x, y, 0))
                    view.OnMouseDown(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.Left, 1, x, y, 0))
                    view.OnMouseUp(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.Left, 1, x, y, 0))
                End Sub)
            Assert.Equal("終点を指定してください", UiThread.Run(Function() window.ST_LA3.Text))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Each_pane_of_the_standard_four_views_shows_the_coordinates_under_the_cursor()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' A point seen in the front, the top and the right side pane, the cursor over it in its pane.
            Dim points = {New GeoPoint(10, 0, 20), New GeoPoint(10, 20, 0), New GeoPoint(0, 10, 20)}
            Assert.True(UiThread.Run(Function() window.OnCommand("MenuId.View.ModelViewport.StandardFour")))
            For i = 0 To 2
                Dim point = points(i)
                Dim shown = UiThread.Run(
                    Function()
                        Dim view = DirectCast(window.CadCanvas1.Parent.Parent, RalveLin.Forms.ModelViewportHost).ModelViews(i)
                        Dim screen = view.Projection.WorldToWindow(point)
                        ' Control.OnMouseMove is protected, so it is invoked through reflection on
                        ' the canvas with a real Windows Forms MouseEventArgs.
                        GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(view.Canvas,
                            {New MouseEventArgs(MouseButtons.None, 0, CInt(Math.Round(screen.x)), CInt(Math.Round(screen.y)), 0)})
                        Return (window.ST_LA4.Text, view.Projection.DeviceToWorldFactor)
                    End Function)
                Dim m = System.Text.RegularExpressions.Regex.Match(shown.Item1, "X=(\S+)  Y=(\S+)  Z=(\S+)")
                Assert.True(m.Success, shown.Item1)
                ' Rounding to whole pixels can move the cursor by up to a pixel, so each
                ' coordinate may differ by up to DeviceToWorldFactor, one device unit in world
                ' units.
                Assert.InRange(Double.Parse(m.Groups(1).Value) - point.x, -shown.Item2, shown.Item2)
                Assert.InRange(Double.Parse(m.Groups(2).Value) - point.y, -shown.Item2, shown.Item2)
                Assert.InRange(Double.Parse(m.Groups(3).Value) - point.z, -shown.Item2, shown.Item2)
            Next
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
