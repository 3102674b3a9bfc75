Imports System.Reflection
Imports CyneVia
Imports RalveLin
Imports RalveLin.GeoObject

''' <summary>
''' Keys pressed in the drawing of a new drawing, handed to the main window's key filter as the message loop hands
''' them, with the repeat bit that Mono sets on every key press: Delete deletes the selection, and a key assigned in
''' the shortcut window runs its command, once while it is held.
''' </summary>
Public Class DrawingKeyTests

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    ''' <summary>A key message on the drawing canvas; returns whether the filter took it.</summary>
    Private Shared Function Send(window As fmMain, key As Keys, Optional msg As Integer = WM_KEYDOWN) As Boolean
        Return UiThread.Run(
            Function()
                window.Activate()
                window.CadCanvas1.Focus()
                Dim filter = DirectCast(GetType(fmMain).GetField("deleteKeyMessageFilter", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), IMessageFilter)
                Dim m = Message.Create(window.CadCanvas1.Handle, msg, New IntPtr(CInt(key)), New IntPtr(&H40000001))
                Return filter.PreFilterMessage(m)
            End Function)
    End Function

    Private Shared Sub AddLine(y As Double)
        UiThread.Run(
            Sub()
                Using MdGlobal.myFrame.Project.Undo.UndoFrame
                    MdGlobal.myFrame.Project.GetActiveModel().Add(Line.TwoPoints(New GeoPoint(0, y, 0), New GeoPoint(50, y, 0)))
                End Using
            End Sub)
    End Sub

    Private Shared Function Objects() As IGeoObject()
        Return UiThread.Run(Function() MdGlobal.myFrame.Project.GetActiveModel().AllObjects.ToArray())
    End Function

    <Fact>
    Public Sub Delete_in_the_drawing_deletes_the_selected_line()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            AddLine(0)
            UiThread.Run(Sub() MdGlobal.myFrame.SelectedObjects = New GeoObjectList(Objects()))
            Assert.True(Send(window, Keys.Delete))
            Assert.Empty(Objects())
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Ctrl_P_in_the_drawing_shows_the_print_page()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' Ctrl can't be held for the filter here, so the key goes to its shortcut handler.
            Assert.True(UiThread.Run(Function() CBool(GetType(fmMain).GetMethod("HandleRegisteredShortcut", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {Keys.Control Or Keys.P, False}))))
            Dim printPage = UiThread.Run(Function() DirectCast(GetType(fmMain).GetField("filePrintView", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), Control))
            Assert.True(UiThread.Run(Function() window.FIlePanel.Visible AndAlso Not window.DrawPanel.Visible AndAlso printPage.Visible))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub Ctrl_A_selects_all_and_the_ribbon_offers_the_edit_commands_for_it()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            AddLine(0)
            Assert.True(UiThread.Run(Function() CBool(GetType(fmMain).GetMethod("HandleRegisteredShortcut", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {Keys.Control Or Keys.A, False}))))
            Assert.Single(UiThread.Run(Function() MdGlobal.myFrame.SelectedObjects.ToArray()))
            ' The window listens to the selection action it hooked at the start: Move and Delete light up.
            Assert.True(UiThread.Run(Function() window.GP2_btnEdit1.Enabled AndAlso window.GP2_btnEdit4.Enabled))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub A_key_assigned_in_the_shortcut_window_runs_its_command_once_while_it_is_held()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            ' The shortcut window, opened by its ribbon button, gets F6 for undo and is confirmed.
            UiThread.Run(
                Sub()
                    Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            Dim dialog = Application.OpenForms.OfType(Of ShortcutSettingsForm)().FirstOrDefault()
                            If dialog Is Nothing Then Return
                            timer.Stop()
                            dialog.CommandTree.SelectedNode = dialog.CommandTree.Nodes.Cast(Of TreeNode)().SelectMany(Function(group) group.Nodes.Cast(Of TreeNode)()).
                                First(Function(node) DirectCast(node.Tag, ShortcutCommand).Id = "MenuId.Edit.Undo")
                            dialog.KeyBox.SelectedIndex = dialog.KeyBox.Items.Cast(Of Object)().ToList().FindIndex(Function(item) item.ToString() = "F6")
                            dialog.AssignButton.PerformClick()
                            dialog.OKButton.PerformClick()
                        End Sub
                    timer.Start()
                    GetType(fmMain).GetMethod("TAB3_btnShortcuts_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {window, EventArgs.Empty})
                    timer.Dispose()
                End Sub)
            AddLine(0)
            AddLine(10)
            ' Held down: the second press is the key's auto-repeat.
            Assert.True(Send(window, Keys.F6))
            Assert.True(Send(window, Keys.F6))
            Assert.Single(Objects())
            Send(window, Keys.F6, WM_KEYUP)
            Assert.True(Send(window, Keys.F6))
            Assert.Empty(Objects())
        Finally
            File.Delete(IO.Path.Combine(DeploymentSettings.LocalProfile, "shortcuts.json"))
            UiThread.CloseAll()
        End Try
    End Sub

End Class
