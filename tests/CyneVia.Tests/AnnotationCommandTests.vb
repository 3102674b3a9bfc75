' Runs annotation commands end to end on the window thread through UiThread. Handler calls a
' private click handler of fmMain by reflection, and Click turns a model point into a mouse move,
' press and release in the active view. Objects reads the active model and Undo rewinds it. A
' command that opens a modal dialog is started by RunWithDialog, whose timer answers the dialog
' from inside its message loop, because the handler does not return until the dialog closes. Every
' test opens a new drawing and closes all windows in Finally, and DrawingAttributeTests reuses
' Handler and Click.
Imports System.Reflection
Imports System.Threading
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>
''' The geometric tolerance, surface finish and clothoid lines entries of the main window's dropdowns, run in a new
''' drawing as a user runs them: the dialog is filled in and confirmed (by a timer on the window thread, while the
''' dialog is modal), the points are clicked in the drawing, the result is in the model and undo takes it away.
''' </summary>
Public Class AnnotationCommandTests

    ''' <summary>
    ''' xUnit builds one instance per test, so TestProfile.Folder is evaluated before every test;
    ''' the value itself is discarded.
    ''' </summary>
    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    Friend Shared Sub Handler(window As fmMain, name As String)
        ' The handler is called like an event handler, with the window as sender. GetMethod yields
        ' Nothing for a wrong name, so a misspelt entry fails with a NullReferenceException on
        ' Invoke.
        GetType(fmMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {window, EventArgs.Empty})
    End Sub

    ''' <summary>Runs a dropdown entry; its dialog gets the texts of the named fields and then OK (or Cancel).</summary>
    Private Shared Sub RunWithDialog(window As fmMain, entry As String, dialogType As String, ok As Boolean, ParamArray fields As String())
        UiThread.Run(
            Sub()
                Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        ' The dialog is matched by type name only. Until the handler has opened
                        ' it, the tick finds nothing and the timer keeps polling every 100 ms.
                        Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = dialogType)
                        If dialog Is Nothing Then Return
                        ' The timer is stopped before the dialog is touched, so only one tick
                        ' fills it in and confirms it.
                        timer.Stop()
                        ' Fields are name/value pairs: with four items i takes 0 and 2, and with
                        ' none the loop is empty and the dialog is only confirmed. Find also
                        ' searches nested controls, and Single needs exactly one control of each
                        ' name.
                        For i = 0 To fields.Length - 2 Step 2
                            dialog.Controls.Find(fields(i), True).Single().Text = fields(i + 1)
                        Next
                        DirectCast(dialog.Controls.Find(If(ok, "okButton", "cancelButton"), True).Single(), Button).PerformClick()
                    End Sub
                timer.Start()
                ' This call blocks while the dialog is modal, and the ticks run inside its message
                ' loop. Disposing afterwards also stops a timer that never found a dialog.
                Handler(window, entry)
                timer.Dispose()
            End Sub)
    End Sub

    ''' <summary>A left click in the active view at the screen point of a model point.</summary>
    Friend Shared Sub Click(point As GeoPoint)
        UiThread.Run(
            Sub()
                Dim view = MdGlobal.myFrame.ActiveView
                Dim screen = view.Projection.WorldToWindow(point)
                ' The screen point is rounded to whole pixels, so 10.6 becomes 11.
                Dim x = CInt(Math.Round(screen.x)), y = CInt(Math.Round(screen.y))
                ' The move comes first so the view has the cursor at the point before it sees the
                ' press.
                view.OnMouseMove(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.None, 0, x, y, 0))
                view.OnMouseDown(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.Left, 1, x, y, 0))
                view.OnMouseUp(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.Left, 1, x, y, 0))
            End Sub)
    End Sub

    Private Shared Function Objects() As IGeoObject()
        ' The objects are copied to an array on the window thread, so the test reads a fixed
        ' snapshot.
        Return UiThread.Run(Function() MdGlobal.myFrame.Project.GetActiveModel().AllObjects.ToArray())
    End Function

    Private Shared Sub Undo()
        UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
    End Sub


    <Fact>
    Public Sub A_geometric_tolerance_from_its_dialog_hangs_on_a_leader_from_the_first_click_and_is_undone()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            RunWithDialog(window, "LD5_Click", "GeometricToleranceDialog", True, "tolerance1TextBox", "0.05", "datum11TextBox", "A")
            Click(New GeoPoint(10, 10, 0))
            Click(New GeoPoint(60, 40, 0))

            Dim frame = Assert.IsType(Of Block)(Assert.Single(Objects()))
            ' The first line of the block ends at the first click, so the leader starts from
            ' there.
            Assert.True(Precision.IsEqual(New GeoPoint(10, 10, 0), frame.Children.OfType(Of Line)().First().EndPoint))
            ' Skip(1) passes over the first text of the block; the remaining texts must be exactly
            ' the two entered fields, in order.
            Assert.Equal({"0.05", "A"}, frame.Children.OfType(Of Text)().Select(Function(t) t.TextString).Skip(1).ToArray())
            ' One undo takes the whole block away.
            Undo()
            Assert.Empty(Objects())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_cancelled_geometric_tolerance_dialog_starts_no_action()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            RunWithDialog(window, "LD5_Click", "GeometricToleranceDialog", False)
            Click(New GeoPoint(10, 10, 0))

            ' Cancelling leaves the selection action active, so the later click draws nothing.
            Assert.IsType(Of RalveLin.Actions.SelectObjectsAction)(UiThread.Run(Function() MdGlobal.myFrame.ActiveAction))
            Assert.Empty(Objects())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_surface_finish_symbol_from_its_dialog_stands_on_the_clicked_point_and_is_undone()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            RunWithDialog(window, "LD7_Click", "SurfaceFinishDialog", True, "parameterATextBox", "Ra 1.6")
            Click(New GeoPoint(20, 10, 0))

            Dim symbol = Assert.IsType(Of Block)(Assert.Single(Objects()))
            Dim vertex As New GeoPoint(20, 10, 0)
            ' The clicked point must be an end of exactly two lines of the symbol.
            Assert.Equal(2, symbol.Children.OfType(Of Line)().Count(Function(l) Precision.IsEqual(l.StartPoint, vertex) OrElse Precision.IsEqual(l.EndPoint, vertex)))
            Assert.Contains(symbol.Children.OfType(Of Text)(), Function(t) t.TextString = "Ra 1.6")
            Undo()
            Assert.Empty(Objects())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Clothoid_lines_put_the_normal_at_the_start_of_the_clicked_clothoid_and_are_undone()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' The clothoid is added in its own undo frame before the command runs, so the final
            ' undo removes only the normal and leaves the clothoid in place.
            Dim clothoid = UiThread.Run(
                Function()
                    Dim made = RalveLin.GeoObject.Clothoid.Construct()
                    made.SetData(New GeoPoint(0, 0, 0), GeoVector.XAxis, GeoVector.YAxis, 60, 0, 50)
                    Using MdGlobal.myFrame.Project.Undo.UndoFrame
                        MdGlobal.myFrame.Project.GetActiveModel().Add(made)
                    End Using
                    Return made
                End Function)
            UiThread.Run(Sub() Handler(window, "SPline5_Click"))
            ' Clicking the clothoid's midpoint picks it. The normal must then be centred on its
            ' start point and perpendicular to its start direction.
            Click(clothoid.PointAt(0.5))

            Dim normal = Assert.Single(Objects().OfType(Of Line)())
            Assert.True(Precision.IsEqual(clothoid.StartPoint, normal.PointAt(0.5)))
            Assert.True(Precision.IsPerpendicular(normal.StartDirection, clothoid.StartDirection, False))
            Undo()
            Assert.Equal({clothoid}, Objects())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
