Imports System.Reflection
Imports System.Threading
Imports CyneVia
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface

''' <summary>
''' The hole window of the main window (holes need no licence): it places holes in a solid through the hole worker,
''' and the placement is undone as one step. Beside it, the sheet-metal tab, which does need a licence, on the Free plan.
''' </summary>
Public Class HoleWindowTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    Private Shared Function Member(window As fmMain, name As String, ParamArray args As Object()) As Object
        Const flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim field = GetType(fmMain).GetField(name, flags)
        If field IsNot Nothing Then Return field.GetValue(window)
        Return GetType(fmMain).GetMethod(name, flags).Invoke(window, args)
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>A left click of the hole action at the screen point of a model point of the active view.</summary>
    Private Shared Sub Click(action As HolePlacementAction, point As GeoPoint)
        Dim view = MdGlobal.myFrame.ActiveView
        Dim screen = view.Projection.WorldToWindow(point)
        action.OnMouseUp(New Substitutes.MouseEventArgs(Substitutes.MouseButtons.Left, 1, CInt(Math.Round(screen.x)), CInt(Math.Round(screen.y)), 0), view)
    End Sub

    ''' <summary>Clicks Apply of the hole window and waits for the worker's result.</summary>
    Private Shared Function Apply(form As HoleForm, action As HolePlacementAction) As String
        UiThread.Run(Sub() Find(Of Button)(form, "ApplyButton").PerformClick())
        Dim deadline = Date.UtcNow.AddSeconds(240)
        Do While UiThread.Run(Function() action.IsBusy) AndAlso Date.UtcNow < deadline
            Thread.Sleep(200)
        Loop
        Return UiThread.Run(Function() action.Message)
    End Function

    Private Shared Function TheSolid() As Solid
        Return UiThread.Run(Function() MdGlobal.myFrame.Project.GetActiveModel().OfType(Of Solid)().Single())
    End Function


    ''' <summary>The hole window of the ribbon's hole button, or of a double click on the canvas at a model point.</summary>
    Private Shared Function OpenHoleWindow(window As fmMain, Optional doubleClick As GeoPoint? = Nothing) As (Form As HoleForm, Action As HolePlacementAction)
        Return UiThread.Run(Function()
                                If doubleClick Is Nothing Then
                                    Member(window, "HoleButtonClick", window, EventArgs.Empty)
                                Else
                                    Dim screen = MdGlobal.myFrame.ActiveView.Projection.WorldToWindow(doubleClick.Value)
                                    Dim canvas = Member(window, "_CadCanvas1")
                                    canvas.GetType().GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, 2, CInt(Math.Round(screen.x)), CInt(Math.Round(screen.y)), 0)})
                                End If
                                Return (DirectCast(Member(window, "holeWindow"), HoleForm), DirectCast(MdGlobal.myFrame.ActiveAction, HolePlacementAction))
                            End Function)
    End Function

    ''' <summary>A through counterbore (the window's sizes: 11 x 6.5 deep) of bore d in the box's height of 20.</summary>
    Private Shared Function Counterbore(d As Double) As Double
        Return Math.PI / 4 * (11 * 11 * 6.5 + d * d * (20 - 6.5))
    End Function

    ''' <summary>The main window on a new drawing with a 60 x 60 x 20 box (from z = 0 up) seen from above, the hole worker beside the tests.</summary>
    Private Shared Function NewDrawingWithBox(ByRef window As fmMain) As Solid
        Dim workerBeside = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxviToKernelWorker.exe")
        If Not File.Exists(workerBeside) Then
            ' The worker is started from beside the program: in the tests, from beside the test assembly.
            File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "IxviToKernelWorker.exe"), workerBeside)
        End If
        window = UiThread.StartOnNewDrawing()
        Return UiThread.Run(
            Function()
                Dim solid = Make3D.MakeBox(GeoPoint.Origin, 60 * GeoVector.XAxis, 60 * GeoVector.YAxis, 20 * GeoVector.ZAxis)
                MdGlobal.myFrame.Project.GetActiveModel().Add(solid)
                MdGlobal.myFrame.ActiveView.Projection.SetDirection(-GeoVector.ZAxis, GeoVector.YAxis, solid.GetBoundingCube(), True)
                Return solid
            End Function)
    End Function

    ''' <summary>
    ''' The main window on a new drawing with a 60 x 60 x 20 box (from z = 0 up) seen from above, and the hole window of the
    ''' ribbon's hole button set to a counterbore, one click on the top face at (30, 30) (or two in a circle of six), applied.
    ''' </summary>
    Private Shared Function PlaceCounterbores(ByRef window As fmMain, ByRef box As Solid, circle As Boolean) As HoleForm
        box = NewDrawingWithBox(window)
        Dim full = box.Volume(0.000001)
        Dim hole = OpenHoleWindow(window)
        UiThread.Run(Sub()
                         Find(Of ComboBox)(hole.Form, "EntryCombo").SelectedIndex = 1
                         If circle Then
                             ' Six on a pitch circle of 30: the first click fixes the face, the second the centre.
                             Find(Of ComboBox)(hole.Form, "ModeCombo").SelectedIndex = 1
                             Find(Of NumericUpDown)(hole.Form, "CircleCountInput").Value = 6
                             Find(Of NumericUpDown)(hole.Form, "PcdInput").Value = 30
                             Click(hole.Action, New GeoPoint(30, 30, 20))
                         End If
                         Click(hole.Action, New GeoPoint(30, 30, 20))
                     End Sub)
        Dim count = If(circle, 6, 1)
        Assert.Equal(count, UiThread.Run(Function() hole.Action.PlacementCount))
        If circle Then Assert.Contains("4: (15, 30, 20)", UiThread.Run(Function() hole.Action.Descriptions))
        Dim message = Apply(hole.Form, hole.Action)
        Assert.True(Math.Abs(full - count * Counterbore(6) - TheSolid().Volume(0.000001)) < 0.001, message)
        Return hole.Form
    End Function

    <Fact>
    Public Sub The_hole_window_places_a_counterbored_hole_and_a_circle_of_six_that_undo_takes_back()
        Dim window As fmMain = Nothing, box As Solid = Nothing
        Try
            Dim form = PlaceCounterbores(window, box, False)
            ' Undo (which ends the hole action and closes its window) gives back the box.
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.True(UiThread.Run(Function() form.IsDisposed))
            Assert.Same(box, TheSolid())
            UiThread.CloseAll()
            PlaceCounterbores(window, box, True)
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.Same(box, TheSolid())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_double_click_on_a_placed_hole_edits_its_diameter_and_the_remove_faces_command_takes_it_away()
        Dim window As fmMain = Nothing, box As Solid = Nothing
        Try
            Dim form = PlaceCounterbores(window, box, False)
            Dim full = box.Volume(0.000001)
            Dim holed = TheSolid()
            UiThread.Run(Sub() Find(Of Button)(form, "CloseButton").PerformClick())

            ' A double click on the counterbore's floor opens the window on that hole: bore 8.
            Dim edit = OpenHoleWindow(window, New GeoPoint(34, 30, 13.5))
            Assert.True(UiThread.Run(Function() edit.Action.IsEditing))
            UiThread.Run(Sub() Find(Of NumericUpDown)(edit.Form, "DiameterInput").Value = 8)
            Dim message = Apply(edit.Form, edit.Action)
            Assert.True(Math.Abs(full - Counterbore(8) - TheSolid().Volume(0.000001)) < 0.001, message)
            UiThread.Run(Sub() Find(Of Button)(edit.Form, "CloseButton").PerformClick())

            ' The hole's faces (those within x 20..40) selected and removed (the command's Enter): the box's volume again.
            UiThread.Run(Sub()
                             MdGlobal.myFrame.SelectedObjects = New GeoObjectList(TheSolid().Shells(0).Faces.Where(Function(f) f.GetBoundingCube().Xmin > 20 AndAlso f.GetBoundingCube().Xmax < 40).ToArray())
                             MdGlobal.myFrame.OnCommand("MenuId.Face.Remove")
                             MdGlobal.myFrame.ActiveAction.OnEnter(Nothing)
                         End Sub)
            Assert.True(Math.Abs(full - TheSolid().Volume(0.000001)) < 0.001)
            ' Undo takes back the removal, the edit (the bore of 6) and the hole.
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.True(Math.Abs(full - Counterbore(8) - TheSolid().Volume(0.000001)) < 0.001)
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.Same(holed, TheSolid())
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.Same(box, TheSolid())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ' The holed box moved by (0, 200, 0) in one undo step, as the move command and the automation's translate do: a double
    ' click on the hole at its new place opens the window on it, and an edit to a bore of 8 cuts it there. Undo of the
    ' edit and of the move brings the hole back to where a double click opens it again.
    <Fact>
    Public Sub A_moved_holed_solid_opens_the_hole_window_on_its_hole_at_the_new_place()
        Dim window As fmMain = Nothing, box As Solid = Nothing
        Try
            Dim form = PlaceCounterbores(window, box, False)
            Dim full = box.Volume(0.000001)
            UiThread.Run(Sub()
                             Find(Of Button)(form, "CloseButton").PerformClick()
                             Dim holed = MdGlobal.myFrame.Project.GetActiveModel().OfType(Of Solid)().Single()
                             Using MdGlobal.myFrame.Project.Undo.UndoFrame
                                 holed.Modify(ModOp.Translate(0, 200, 0))
                             End Using
                             MdGlobal.myFrame.ActiveView.Projection.SetDirection(-GeoVector.ZAxis, GeoVector.YAxis, holed.GetBoundingCube(), True)
                         End Sub)
            Dim edit = OpenHoleWindow(window, New GeoPoint(34, 230, 13.5))
            Assert.True(UiThread.Run(Function() edit.Action.IsEditing))
            UiThread.Run(Sub() Find(Of NumericUpDown)(edit.Form, "DiameterInput").Value = 8)
            Dim message = Apply(edit.Form, edit.Action)
            Assert.True(Math.Abs(full - Counterbore(8) - TheSolid().Volume(0.000001)) < 0.001, message)
            Assert.Equal(200, TheSolid().GetBoundingCube().Ymin, 6)
            UiThread.Run(Sub()
                             Find(Of Button)(edit.Form, "CloseButton").PerformClick()
                             MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo")
                             MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo")
                             MdGlobal.myFrame.ActiveView.Projection.SetDirection(-GeoVector.ZAxis, GeoVector.YAxis, box.GetBoundingCube(), True)
                         End Sub)
            Assert.True(UiThread.Run(Function() OpenHoleWindow(window, New GeoPoint(34, 30, 13.5)).Action.IsEditing))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ''' <summary>A blind hole of bore d, 10 deep, with the 118° drill tip (a cone of height d / 2 / tan 59°).</summary>
    Private Shared Function Blind(d As Double) As Double
        Return Math.PI / 4 * d * d * (10 + d / 2 / Math.Tan(59 * Math.PI / 180) / 3)
    End Function

    ' A blind hole with its drill tip, then edited by a double click on the tip to a bore of 8 while the holed solid is
    ' selected: the replaced solid leaves the selection, so a measure started next can't work on the old body.
    <Fact>
    Public Sub A_blind_hole_with_a_drill_tip_is_cut_and_edited_and_the_replaced_solid_leaves_the_selection()
        Dim window As fmMain = Nothing
        Try
            Dim full = NewDrawingWithBox(window).Volume(0.000001)
            Dim hole = OpenHoleWindow(window)
            UiThread.Run(Sub()
                             Find(Of ComboBox)(hole.Form, "EndCombo").SelectedIndex = 1
                             Click(hole.Action, New GeoPoint(30, 30, 20))
                         End Sub)
            Dim message = Apply(hole.Form, hole.Action)
            Assert.True(Math.Abs(full - Blind(6) - TheSolid().Volume(0.000001)) < 0.001, message)
            Dim holed = TheSolid()
            UiThread.Run(Sub()
                             Find(Of Button)(hole.Form, "CloseButton").PerformClick()
                             MdGlobal.myFrame.SelectedObjects = New GeoObjectList(holed)
                         End Sub)
            Dim edit = OpenHoleWindow(window, New GeoPoint(31, 30, 9))
            UiThread.Run(Sub() Find(Of NumericUpDown)(edit.Form, "DiameterInput").Value = 8)
            message = Apply(edit.Form, edit.Action)
            Assert.True(Math.Abs(full - Blind(8) - TheSolid().Volume(0.000001)) < 0.001, message)
            Assert.Empty(UiThread.Run(Function() MdGlobal.myFrame.SelectedObjects.ToArray()))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    ' The sheet-metal tab needs an STD or Pro licence: without one (the tests' profile has no licence file) its buttons are
    ' disabled, and its commands, reached by id, refuse with the licence message and start no action.
    <Fact>
    Public Sub On_the_Free_plan_the_sheet_metal_tab_is_disabled_and_its_commands_refuse_with_the_licence_message()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Assert.Equal(AppLicensePlan.Free, LicenseManager.CurrentSession.Plan)
            Dim buttons = UiThread.Run(Function() DirectCast(Member(window, "sheetMetalButtons"), List(Of Krypton.Ribbon.KryptonRibbonGroupButton)).ToList())
            Assert.Equal([Enum].GetValues(GetType(SheetMetalCommand)).Cast(Of SheetMetalCommand)().Select(Function(c) SheetMetalCommandAction.CommandId(c)).Distinct().Count(), buttons.Count)
            Assert.All(buttons, Sub(b) Assert.False(b.Enabled))
            Dim title = DialogText.Get("ライセンス機能制限")
            For Each id In buttons.Select(Function(b) CStr(b.Tag))
                Dim handled = UiThread.Run(Function() window.BeginInvoke(New Func(Of Boolean)(Function() window.OnCommand(id))))
                Dim refusal As Form = Nothing
                Dim deadline = Date.UtcNow.AddSeconds(30)
                Do While refusal Is Nothing AndAlso Date.UtcNow < deadline
                    Thread.Sleep(50)
                    refusal = UiThread.Run(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title))
                Loop
                Assert.NotNull(refusal)
                UiThread.Run(Sub() refusal.Close())
                Assert.True(CBool(window.EndInvoke(handled)))
                Assert.False(UiThread.Run(Function() TypeOf MdGlobal.myFrame.ActiveAction Is SheetMetalCommandAction))
                Assert.Null(UiThread.Run(Function() Member(window, "sheetMetalWindow")))
            Next
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
