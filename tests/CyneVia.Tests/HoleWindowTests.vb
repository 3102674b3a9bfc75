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

    ''' <summary>The main window on a new drawing (the file screen's first button).</summary>
    Private Shared Function StartOnNewDrawing() As fmMain
        Dim window = UiThread.Run(
            Function()
                Dim created As New fmMain()
                created.Show()
                Return created
            End Function)
        Dim ready = False
        Dim deadline = Date.UtcNow.AddSeconds(90)
        Do Until ready OrElse Date.UtcNow > deadline
            Thread.Sleep(200)
            ready = UiThread.Run(
                Function()
                    For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot window).ToList()
                        other.Close()
                    Next
                    Return window.FIlePanel.Visible AndAlso MdGlobal.myFrame IsNot Nothing
                End Function)
        Loop
        Assert.True(ready)
        UiThread.Run(Sub() Member(window, "Button1_Click", window, EventArgs.Empty))
        Return window
    End Function

    Private Shared Sub CloseAll()
        UiThread.Run(Sub()
                         ' The drawing is left unsaved: closing does not ask.
                         If MdGlobal.myFrame?.Project IsNot Nothing Then MdGlobal.myFrame.Project.IsModified = False
                         For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                             open.Close()
                         Next
                     End Sub)
    End Sub

    <Fact>
    Public Sub The_hole_window_places_a_counterbored_hole_that_undo_takes_back_and_lays_out_a_circle_of_six()
        Dim workerBeside = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxviToKernelWorker.exe")
        If Not File.Exists(workerBeside) Then
            ' The worker is started from beside the program: in the tests, from beside the test assembly.
            File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "IxviToKernelWorker.exe"), workerBeside)
        End If
        Dim window = StartOnNewDrawing()
        Try
            ' A 60 x 60 x 20 box in the new drawing, seen from above. The box lies below
            ' the world origin: the view's pick beam starts on the projection plane through the origin (Projection.PointBeam)
            ' and the hole window takes the nearest face in front of it.
            Dim box = UiThread.Run(
                Function()
                    Dim solid = Make3D.MakeBox(New GeoPoint(0, 0, -30), 60 * GeoVector.XAxis, 60 * GeoVector.YAxis, 20 * GeoVector.ZAxis)
                    ' Make3D.MakeBox leaves its faces' OrientedOutward flags unset; the kernel's own orientation pass sets them
                    ' (the hole window takes the hole direction from the picked face's outward normal).
                    solid.Shells(0).AssertOutwardOrientation()
                    MdGlobal.myFrame.Project.GetActiveModel().Add(solid)
                    MdGlobal.myFrame.ActiveView.Projection.SetDirection(-GeoVector.ZAxis, GeoVector.YAxis, solid.GetBoundingCube(), True)
                    Return solid
                End Function)
            Dim full = box.Volume(0.000001)

            ' The ribbon's hole button: the window with its action; a counterbore (the window's sizes: bore 6, counterbore
            ' 11 x 6.5, through) at the centre of the top face.
            Dim form = UiThread.Run(Function()
                                        Member(window, "HoleButtonClick", window, EventArgs.Empty)
                                        Return DirectCast(Member(window, "holeWindow"), HoleForm)
                                    End Function)
            Dim action = UiThread.Run(Function() DirectCast(MdGlobal.myFrame.ActiveAction, HolePlacementAction))
            UiThread.Run(Sub()
                             Find(Of ComboBox)(form, "EntryCombo").SelectedIndex = 1
                             Click(action, New GeoPoint(30, 30, -10))
                         End Sub)
            Assert.Equal(1, UiThread.Run(Function() action.PlacementCount))
            Dim counterbore = Math.PI / 4 * (11 * 11 * 6.5 + 6 * 6 * (20 - 6.5))
            Dim message = Apply(form, action)
            Dim holed = TheSolid()
            Assert.True(Math.Abs(full - counterbore - holed.Volume(0.000001)) < 0.001, message)
            ' Undo (which ends the hole action and closes its window) gives back the box.
            UiThread.Run(Sub() MdGlobal.myFrame.OnCommand("MenuId.Edit.Undo"))
            Assert.True(UiThread.Run(Function() form.IsDisposed))
            Assert.Same(box, TheSolid())

            ' Six on a pitch circle of 30 round the centre: the first click fixes the face, the second the centre. (Not
            ' applied here: each further cut of the same solid takes the boolean about a minute more, past the worker's limit.)
            form = UiThread.Run(Function()
                                    Member(window, "HoleButtonClick", window, EventArgs.Empty)
                                    Return DirectCast(Member(window, "holeWindow"), HoleForm)
                                End Function)
            action = UiThread.Run(Function() DirectCast(MdGlobal.myFrame.ActiveAction, HolePlacementAction))
            UiThread.Run(Sub()
                             Find(Of ComboBox)(form, "ModeCombo").SelectedIndex = 1
                             Find(Of NumericUpDown)(form, "CircleCountInput").Value = 6
                             Find(Of NumericUpDown)(form, "PcdInput").Value = 30
                             Click(action, New GeoPoint(30, 30, -10))
                             Click(action, New GeoPoint(30, 30, -10))
                         End Sub)
            Assert.Equal(6, UiThread.Run(Function() action.PlacementCount))
            Assert.Contains("1: (45, 30, -10)", UiThread.Run(Function() action.Descriptions))
            Assert.Contains("4: (15, 30, -10)", UiThread.Run(Function() action.Descriptions))
            ' Remove takes the centre away again.
            UiThread.Run(Sub() Find(Of Button)(form, "RemoveButton").PerformClick())
            Assert.Equal(0, UiThread.Run(Function() action.PlacementCount))
        Finally
            CloseAll()
        End Try
    End Sub

    ' The sheet-metal tab needs an STD or Pro licence: without one (the tests' profile has no licence file) its buttons are
    ' disabled, and its commands, reached by id, refuse with the licence message and start no action.
    <Fact>
    Public Sub On_the_Free_plan_the_sheet_metal_tab_is_disabled_and_its_commands_refuse_with_the_licence_message()
        Dim window = StartOnNewDrawing()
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
            CloseAll()
        End Try
    End Sub

End Class
