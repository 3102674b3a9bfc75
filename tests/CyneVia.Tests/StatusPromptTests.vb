Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>The status bar of the main window prompts for the current input of a command in words (the string table's).</summary>
Public Class StatusPromptTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub The_line_command_prompts_for_its_start_point_and_then_for_its_end_point()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Constr.Line.TwoPoints"))
            Assert.Equal("始点を指定してください", UiThread.Run(Function() window.ST_LA3.Text))
            UiThread.Run(
                Sub()
                    Dim view = MdGlobal.myFrame.ActiveView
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

End Class
