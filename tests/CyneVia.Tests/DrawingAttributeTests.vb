' Drives the main window as a user would, on the window thread through UiThread. It reuses Handler
' and Click from AnnotationCommandTests and reaches private members of fmMain by reflection. Most
' tests change the project's current attributes through the width box CB1, the pattern box CB3,
' the colour box CB2, a menu command or a layer. They check that the change shows in the boxes and
' in what is drawn next, and that it comes back out as a single undo step. DrawLine draws through
' the line command itself, and each test opens a new drawing and closes all windows in Finally.
Imports System.Reflection
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>
''' A new drawing's line width and pattern dropdowns, its construction lines and the model-viewport split, run from the
''' main window as a user runs them.
''' </summary>
Public Class DrawingAttributeTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so TestProfile.Folder is evaluated before every
    ''' test; its value is thrown away.
    ''' </summary>
    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    ''' <summary>A line drawn with the line command between two clicked points (then Escape).</summary>
    Private Shared Function DrawLine(window As fmMain, start As GeoPoint, [end] As GeoPoint) As Line
        UiThread.Run(Sub() AnnotationCommandTests.Handler(window, "mLine1_Click"))
        AnnotationCommandTests.Click(start)
        AnnotationCommandTests.Click([end])
        ' Escape ends the line command, so the active action is back to object selection for the
        ' next command; the key handler's return value is dropped.
        UiThread.Run(Function() MdGlobal.myFrame.PreProcessKeyDown(New Substitutes.KeyEventArgs(Substitutes.Keys.Escape)))
        ' The line is found by its start point, so exactly one line in the model must start there,
        ' or Single throws.
        Return UiThread.Run(Function() MdGlobal.myFrame.Project.GetActiveModel().AllObjects.OfType(Of Line)().Single(Function(l) Precision.IsEqual(l.StartPoint, start)))
    End Function

    Private Shared Function ItemIndex(combo As ComboBox, text As String) As Integer
        ' Entries are compared by display text. An absent entry gives -1, which as SelectedIndex
        ' leaves the box with nothing selected.
        Return combo.Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToList().IndexOf(text)
    End Function

    <Fact>
    Public Sub The_width_and_pattern_dropdowns_list_a_new_drawings_entries_and_a_chosen_one_restyles_the_selection()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    ' These are a new drawing's defaults: 規定値 in the width box and 実線 in the
                    ' pattern box.
                    Assert.Equal("規定値", window.CB1.SelectedItem.ToString())
                    Assert.Equal("実線", window.CB3.SelectedItem.ToString())
                End Sub)
            Dim line = DrawLine(window, New GeoPoint(0, 0, 0), New GeoPoint(50, 0, 0))
            UiThread.Run(
                Sub()
                    ' The line is selected first, so the box changes that follow restyle it; the
                    ' asserts read that same Line object.
                    DirectCast(MdGlobal.myFrame.ActiveAction, Actions.SelectObjectsAction).SetSelectedObjects(New GeoObjectList(line))
                    window.CB1.SelectedIndex = ItemIndex(window.CB1, "0.5mm")
                    window.CB3.SelectedIndex = ItemIndex(window.CB3, "破線")
                End Sub)

            Assert.Equal(0.5, line.LineWidth.Width)
            Assert.Equal("破線", line.LinePattern.Name)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_construction_line_shows_at_once_and_a_line_drawn_after_it_keeps_the_drawings_attributes()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(Sub() AnnotationCommandTests.Handler(window, "mKLine2_Click"))
            AnnotationCommandTests.Click(New GeoPoint(20, 20, 0))
            UiThread.Run(Function() MdGlobal.myFrame.PreProcessKeyDown(New Substitutes.KeyEventArgs(Substitutes.Keys.Escape)))
            Dim construction = UiThread.Run(Function() MdGlobal.myFrame.Project.GetActiveModel().AllObjects.OfType(Of Line)().Single())
            ' The construction line's layer must already be visible in the active view right after
            ' the command ends.
            Assert.True(UiThread.Run(Function() DirectCast(MdGlobal.myFrame.ActiveView, ModelView).IsLayerVisible(construction.Layer)))

            Dim line = DrawLine(window, New GeoPoint(0, 0, 0), New GeoPoint(50, 0, 0))

            Dim project = MdGlobal.myFrame.Project
            ' The line drawn afterwards uses the project's current colour object itself
            ' (Assert.Same), and the width and pattern named 細線.
            Assert.Same(project.ColorList.Current, line.ColorDef)
            Assert.Equal("細線", line.LineWidth.Name)
            Assert.Equal("細線", line.LinePattern.Name)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Each_model_viewport_split_shows_its_views_and_leaves_a_model_view_active()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim host = UiThread.Run(Function() DirectCast(GetType(fmMain).GetField("modelViewportHost", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), RalveLin.Forms.ModelViewportHost))
            ' Each pair is a menu suffix and the view count it should give. Single comes last, so
            ' the drawing ends with one view.
            For Each viewport In {("TwoVertical", 2), ("ThreeLeft", 3), ("StandardFour", 4), ("Single", 1)}
                ' The Boolean result of TryExecuteMenuCommand must be True; the layout name serves
                ' as the failure message.
                Dim ran = UiThread.Run(Function() CBool(GetType(fmMain).GetMethod("TryExecuteMenuCommand", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {"MenuId.View.ModelViewport." & viewport.Item1})))
                Assert.True(ran, viewport.Item1)
                Assert.Equal(viewport.Item2, UiThread.Run(Function() host.ModelViews.Count))
                Assert.IsType(Of ModelView)(UiThread.Run(Function() MdGlobal.myFrame.ActiveView))
            Next
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub An_interference_check_with_the_layer_it_adds_is_one_undo_step()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim project = UiThread.Run(Function() MdGlobal.myFrame.Project)
            UiThread.Run(
                Sub()
                    ' Two 100-unit cubes, the second shifted by 50 on each axis, overlap in a
                    ' 50-unit cube. They are added in one undo frame, so their insertion is a step
                    ' of its own.
                    Dim boxes As New GeoObjectList(Make3D.MakeBox(New GeoPoint(0, 0, 0), New GeoVector(100, 0, 0), New GeoVector(0, 100, 0), New GeoVector(0, 0, 100)),
                                                   Make3D.MakeBox(New GeoPoint(50, 50, 50), New GeoVector(100, 0, 0), New GeoVector(0, 100, 0), New GeoVector(0, 0, 100)))
                    Using project.Undo.UndoFrame
                        project.GetActiveModel().Add(boxes)
                    End Using
                    DirectCast(MdGlobal.myFrame.ActiveAction, Actions.SelectObjectsAction).SetSelectedObjects(boxes)
                    GetType(fmMain).GetMethod("TryExecuteMenuCommand", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {"MenuId.Constr.Solid.InterferenceCheck"})
                End Sub)
            ' the result's message box is closed once it shows
            Dim closed = False
            Dim deadline = Date.UtcNow.AddSeconds(60)
            ' Polls every 200 ms, for at most 60 s, and closes the first modal form it finds;
            ' closed stays False if none ever appears.
            Do Until closed OrElse Date.UtcNow > deadline
                Threading.Thread.Sleep(200)
                closed = UiThread.Run(
                    Function()
                        Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                        box?.Close()
                        Return box IsNot Nothing
                    End Function)
            Loop
            Assert.True(closed)
            UiThread.Run(
                Sub()
                    ' The two boxes plus the check's result make 3 objects. A single undo must
                    ' remove both the result and the added layer, leaving 2.
                    Assert.Equal(3, project.GetActiveModel().Count)
                    Assert.NotNull(project.LayerList.Find("干渉チェック"))
                    project.Undo.UndoLastStep()
                    Assert.Equal(2, project.GetActiveModel().Count)
                    Assert.Null(project.LayerList.Find("干渉チェック"))
                End Sub)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_new_colour_from_the_colour_dialog_made_current_is_one_undo_step()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    Dim colors = MdGlobal.myFrame.Project.ColorList
                    Dim count = colors.Count
                    Dim before = colors.Current
                    ' The arguments follow JDColor's convention: number 0 with a real colour is an
                    ' RGB pick, here 12, 34, 56. The call must add one colour-list entry, and one
                    ' undo must remove it and restore the previous current colour object.
                    GetType(fmMain).GetMethod("SetProjectCurrentColorFromDialogColor", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {0, System.Drawing.Color.FromArgb(12, 34, 56)})
                    Assert.Equal(count + 1, colors.Count)
                    MdGlobal.myFrame.Project.Undo.UndoLastStep()
                    Assert.Equal(count, colors.Count)
                    Assert.Same(before, colors.Current)
                End Sub)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub The_layer_box_shows_the_current_layer_after_an_undo_and_a_redo_of_making_it_current()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    Dim layers = MdGlobal.myFrame.Project.LayerList
                    Dim shown = GetType(fmMain).GetField("toolbarLayerDisplayName", BindingFlags.Instance Or BindingFlags.NonPublic)
                    ' Making LK current is undone and redone as a step. The private toolbar
                    ' display field must follow, showing 0 after the undo and LK after the redo.
                    layers.Current = layers.CreateOrFind("LK")
                    window.SetLayer_Now()
                    MdGlobal.myFrame.Project.Undo.UndoLastStep()
                    Assert.Equal("0", shown.GetValue(window))
                    MdGlobal.myFrame.Project.Undo.RedoLastStep()
                    Assert.Equal("LK", shown.GetValue(window))
                End Sub)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_ByLayer_pick_in_the_colour_box_is_one_undo_step_and_a_colour_picked_after_ByBlock_is_drawn_with()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    Dim colors = MdGlobal.myFrame.Project.ColorList
                    ' Index 0 is the ByLayer pick. Once it is undone, the box falls back to the
                    ' current colour, which sits two entries down (CurrentIndex + 2) behind the
                    ' two leading entries.
                    window.CB2.SelectedIndex = 0
                    MdGlobal.myFrame.Project.Undo.UndoLastStep()
                    Assert.False(colors.CurrentByLayer)
                    Assert.Equal(colors.CurrentIndex + 2, window.CB2.SelectedIndex)
                    window.CB2.SelectedIndex = 1
                    ' Index 1 and then index 2: the colour picked right after index 1 must stay
                    ' selected. Entry 2 maps to ColorList(0), the colour the next line is drawn
                    ' with.
                    window.CB2.SelectedIndex = 2
                    Assert.Equal(2, window.CB2.SelectedIndex)
                End Sub)
            Dim line = DrawLine(window, New GeoPoint(0, 0, 0), New GeoPoint(50, 0, 0))
            Assert.Same(MdGlobal.myFrame.Project.ColorList(0), line.ColorDef)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_ByLayer_or_ByBlock_pick_in_the_width_and_pattern_boxes_is_one_undo_step_and_an_entry_picked_after_it_is_drawn_with()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    Dim project = MdGlobal.myFrame.Project
                    ' CB1 index 1 and CB3 index 0 are the by-block width and by-layer pattern
                    ' picks. Each is undone separately, last one first, and the redo must bring
                    ' CB1 back to index 1.
                    window.CB1.SelectedIndex = 1
                    window.CB3.SelectedIndex = 0
                    project.Undo.UndoLastStep()
                    Assert.False(project.LinePatternList.CurrentByLayer)
                    Assert.Equal("実線", window.CB3.SelectedItem.ToString())
                    project.Undo.UndoLastStep()
                    Assert.False(project.LineWidthList.CurrentByBlock)
                    project.Undo.RedoLastStep()
                    Assert.Equal(1, window.CB1.SelectedIndex)
                    ' A real entry picked right after a special one must stick, both in the boxes
                    ' and on the next line drawn.
                    window.CB1.SelectedIndex = 0
                    window.CB1.SelectedIndex = ItemIndex(window.CB1, "0.35mm")
                    window.CB3.SelectedIndex = 1
                    window.CB3.SelectedIndex = ItemIndex(window.CB3, "破線")
                    Assert.Equal("0.35mm", window.CB1.SelectedItem.ToString())
                    Assert.Equal("破線", window.CB3.SelectedItem.ToString())
                End Sub)
            Dim line = DrawLine(window, New GeoPoint(0, 0, 0), New GeoPoint(50, 0, 0))
            Assert.Equal(0.35, line.LineWidth.Width)
            Assert.Equal("破線", line.LinePattern.Name)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_layer_transparency_set_while_active_layer_focus_is_on_stays_when_the_focus_is_turned_off()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            UiThread.Run(
                Sub()
                    ' Layer 0 is changed while the focus toggle is on; turning the toggle off must
                    ' leave its transparency at 100.
                    Dim layer = MdGlobal.myFrame.Project.LayerList(0)
                    AnnotationCommandTests.Handler(window, "AcLayer_not1_Click")
                    Assert.True(window.AcLayer_not1.Checked)
                    Assert.True(New csCyneVia().UpdateLayerByIndex(MdGlobal.myFrame, 0, transparency:=100))
                    AnnotationCommandTests.Handler(window, "AcLayer_not1_Click")
                    Assert.Equal(100, layer.Transparency)
                End Sub)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Hiding_the_draft_lines_in_a_split_viewport_is_one_undo_step()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' The view is split in two first, so the toggle has to act on every model view.
            UiThread.Run(Function() GetType(fmMain).GetMethod("TryExecuteMenuCommand", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {"MenuId.View.ModelViewport.TwoVertical"}))
            UiThread.Run(
                Sub()
                    Dim project = MdGlobal.myFrame.Project
                    Dim views = MdGlobal.myFrame.AllViews.OfType(Of ModelView)().ToList()
                    Dim layer As RalveLin.Attribute.Layer
                    ' The layer is made and shown in both views inside its own undo frame, so the
                    ' later undo only takes back the toggle.
                    Using project.Undo.UndoFrame
                        layer = project.LayerList.CreateOrFind("下書き線")
                        For Each view In views
                            view.SetLayerVisibility(layer, True)
                        Next
                    End Using
                    MdGlobal.myFrame.OnCommand("MenuId.Constr.DraftLine.ToggleVisible")
                    Assert.Equal(2, views.Count)
                    ' The toggle must hide the layer in both views, and one undo must show it in
                    ' both again.
                    Assert.All(views, Sub(view) Assert.False(view.IsLayerVisible(layer)))
                    project.Undo.UndoLastStep()
                    Assert.All(views, Sub(view) Assert.True(view.IsLayerVisible(layer)))
                End Sub)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
