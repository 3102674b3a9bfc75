' Runs the main form's status-bar progress display, its window-closing and shutdown sequence, the
' block manager window, and the toolbar and menu command handlers. Work from other threads reaches
' the UI through BeginInvoke. A blocked save cancels the close. The block manager is kept as a
' single `blockManagerForm` instance: it is hidden while an insertion action runs and shown again
' when the action's done event fires. `OnCommand` and `OnUpdateCommand` test each menu id in a
' fixed order and claim the first match. Unmatched ids return False so the caller can route them
' elsewhere. Toolbar buttons mostly forward fixed menu ids to the frame or canvas and then
' repaint.
Imports System.ComponentModel
Imports System.IO
Imports RalveLin.GeoObject.SnapPointFinder
Imports RalveLin.UserInterface
Imports RalveLin
Imports RalveLin.Actions
Imports System.Threading
Imports System.Drawing.Text

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler

    ''' <summary>
    ''' Shows or hides the status-bar progress. A positive percent gives a determinate bar, zero or
    ''' less gives a marquee, and show=False clears the label and resets the bar.
    ''' </summary>
    Private Sub ShowStatusProgress(ByVal show As Boolean, ByVal percent As Double, ByVal title As String)
        ' A disposed form has no usable controls or handle, so calls arriving during or after
        ' shutdown are dropped.
        If Me.IsDisposed OrElse Me.Disposing Then
            Return
        End If

        ' 別スレッドからはウィンドウメッセージを投げる.
        If Me.InvokeRequired Then
            Dim generation = Volatile.Read(statusProgressGeneration)
            Try
                ' Re-enters this same method on the UI thread with the same arguments. BeginInvoke
                ' throws InvalidOperationException when the window handle does not exist or is
                ' being destroyed, and that case is silently ignored.
                BeginInvoke(Sub()
                                ShowStatusProgress(show, percent, title)
                            End Sub)
            Catch ex As InvalidOperationException
            End Try
        Else
            ' Interlocked is used because the counter is also read from worker threads through
            ' Volatile.Read.
            If Not show Then
                ' プログレス表示完了の表示が消されていない状況下なら表示を消す.
                Interlocked.Increment(statusProgressGeneration)
            End If
            If show Then
                ' A Nothing title leaves the current label text unchanged, so repeated percent
                ' updates can pass Nothing.
                If title IsNot Nothing Then ' タイトルが渡されている場合は常に更新
                    PROG_XT.Text = title
                End If

                If percent > 0 Then
                    If PROG1.Style <> ProgressBarStyle.Continuous Then
                        PROG1.Style = ProgressBarStyle.Continuous
                    End If
                    ' Clamps to 0..100 and rounds to a whole percent, e.g. 123.4 becomes 100 and
                    ' 37.6 becomes 38. The bar's Value setter rejects anything outside its range.
                    Dim displayPercent = CInt(Math.Max(0, Math.Min(100, percent)))
                    If PROG1.Value <> displayPercent Then
                        ' ProgressBar.Value は1%単位で更新しないとWindowsの描画キューが増えるため.
                        PROG1.Value = displayPercent
                    End If
                Else
                    ' Value is zeroed before switching to Marquee so a later switch back to
                    ' Continuous does not briefly show a stale fill.
                    PROG1.Value = 0
                    If PROG1.Style <> ProgressBarStyle.Marquee Then
                        PROG1.Style = ProgressBarStyle.Marquee
                    End If
                    PROG1.MarqueeAnimationSpeed = 30
                End If
            Else
                ' Speed 0 stops the marquee animation, and the style is returned to Continuous so
                ' the next determinate update starts from an empty bar.
                PROG_XT.Text = ""
                PROG1.MarqueeAnimationSpeed = 0
                If PROG1.Style <> ProgressBarStyle.Continuous Then
                    PROG1.Style = ProgressBarStyle.Continuous
                End If
                PROG1.Value = 0
            End If

            ' Update repaints the status strip immediately rather than waiting for the message
            ' loop, so progress stays visible while the UI thread is busy.
            StatusStrip1.Update()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no frame or no active view. Callers treat that as "no
    ''' projection" and disable or skip the dependent UI.
    ''' </summary>
    Private Function GetActiveProjection() As RalveLin.Projection
        If myFrame Is Nothing OrElse myFrame.ActiveView Is Nothing Then
            Return Nothing
        End If
        Return myFrame.ActiveView.Projection
    End Function

    ''' <summary>
    ''' Keeps exactly one ShowDrawingPlaneChanged subscription, on the active view's projection. The
    ''' ReferenceEquals check makes repeated calls for the same projection a no-op, so the handler
    ''' is never attached twice.
    ''' </summary>
    Private Sub HookWorkPlaneVisibilityChanged()
        Dim projection = GetActiveProjection()
        If ReferenceEquals(hookedWorkPlaneProjection, projection) Then
            Return
        End If

        ' The old projection is unhooked before the field is replaced, so a view that is no longer
        ' active cannot keep toggling the button. A Nothing projection simply leaves nothing
        ' hooked.
        If hookedWorkPlaneProjection IsNot Nothing Then
            RemoveHandler hookedWorkPlaneProjection.ShowDrawingPlaneChanged, AddressOf OnShowDrawingPlaneChanged
        End If

        hookedWorkPlaneProjection = projection

        If hookedWorkPlaneProjection IsNot Nothing Then
            AddHandler hookedWorkPlaneProjection.ShowDrawingPlaneChanged, AddressOf OnShowDrawingPlaneChanged
        End If
    End Sub

    Private Sub OnShowDrawingPlaneChanged(ByVal isShown As Boolean)
        ' The projection may raise this event off the UI thread, so the call is re-posted with the
        ' same flag before the button is touched.
        If InvokeRequired Then
            BeginInvoke(New Action(Of Boolean)(AddressOf OnShowDrawingPlaneChanged), isShown)
            Return
        End If

        WorkPlaneONOFF.Checked = isShown
    End Sub

    ''' <summary>
    ''' Pulls the current drawing-plane visibility into the toggle button. With no active projection
    ''' the button keeps its last state.
    ''' </summary>
    Private Sub SyncWorkPlaneButton()
        Dim projection = GetActiveProjection()
        If projection Is Nothing Then
            Return
        End If

        WorkPlaneONOFF.Checked = projection.ShowDrawingPlane
    End Sub

    ''' <summary>
    ''' WCS mark toggle is always enabled. The UCS mark toggle is enabled only when the active
    ''' projection has a user coordinate system, and is checked only if that holds and the setting
    ''' is on. Both settings fall back to True when unset. The three UCS edit buttons need only a
    ''' projection.
    ''' </summary>
    Private Sub SyncUcsCommandButtons()
        Dim projection = GetActiveProjection()
        Dim hasUcs = projection IsNot Nothing AndAlso projection.HasUserCoordinateSystem
        Dim showWcs = Settings.GlobalSettings.GetBoolValue("Display.WorldCoordinateMark.Show", True)
        Dim showUcs = hasUcs AndAlso Settings.GlobalSettings.GetBoolValue("Display.UserCoordinateMark.Show", True)

        WCS_ON_OFF.Enabled = True
        WCS_ON_OFF.Checked = showWcs
        UCS_ON_OFF.Enabled = hasUcs
        UCS_ON_OFF.Checked = showUcs

        Dim hasProjection = projection IsNot Nothing
        UCS_Z_FILIP.Enabled = hasProjection
        UCS_X_PT.Enabled = hasProjection
        UCS_BASE.Enabled = hasProjection
    End Sub

    Private Sub fmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' In startup preview mode the form closes without save prompts, block-manager state saving
        ' or auto-save shutdown.
        If startupPreviewMode Then
            Return
        End If

        If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
            Dim project = myFrame.Project
            ' The modified flag and file name are captured before saving so they can be put back
            ' if the save throws partway.
            Dim wasModified = project.IsModified
            Dim previousFileName = project.FileName
            Try
                ' SaveModified returning False means the close must not proceed. Any pending
                ' update apply is cancelled too, since the application is staying open.
                If Not project.SaveModified() Then
                    e.Cancel = True
                    UpdateService.CancelApply()
                    UpdateDocumentTitle()
                    Return
                End If
            Catch ex As Exception
                e.Cancel = True
                UpdateService.CancelApply()
                ' Restores the name and the modified flag so the title bar and the next close
                ' prompt still treat the drawing as unsaved.
                project.FileName = previousFileName
                If wasModified Then
                    project.IsModified = True
                End If
                UpdateDocumentTitle()
                MessageBox.Show(
                    Me,
                    DialogText.Get("図面を保存できなかったため、終了を中止しました。") & Environment.NewLine &
                    DialogText.Get("保存先の空き容量やアクセス権を確認し、もう一度保存してください。") & Environment.NewLine &
                    ex.Message,
                    DialogText.Get("図面を保存できません"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Return
            End Try
        End If
        ' Block manager state and auto-save shutdown are handled only once the close is going
        ' ahead, i.e. after every cancel path above has returned.
        If blockManagerForm IsNot Nothing AndAlso Not blockManagerForm.IsDisposed Then
            blockManagerForm.SavePersistentState()
        End If
        ShutdownAutoSaveSystem()
    End Sub

    ''' <summary>
    ''' Tears down services, child windows and every event subscription this form holds on frame,
    ''' project and projection objects. This stops those objects from calling back into a closed
    ''' form.
    ''' </summary>
    Private Sub fmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ShutdownCustomization()
        ShutdownUpdates()
        ShutdownAutoSaveSystem()
        If blockManagerForm IsNot Nothing AndAlso Not blockManagerForm.IsDisposed Then
            blockManagerForm.Close()
            blockManagerForm = Nothing
        End If
        ' Application.Idle is a static event, so without this removal the closed form would stay
        ' referenced and keep receiving idle callbacks.
        RemoveHandler Application.Idle, AddressOf OnApplicationIdleUpdateUndoRedo
        If modelViewportHost IsNot Nothing Then
            modelViewportHost.Shutdown()
            modelViewportHost = Nothing
        End If
        UnhookFrameStatusEvents()
        UnhookFrameDocumentEvents()
        UnhookProjectLayerState()
        If hookedColorList IsNot Nothing Then
            RemoveHandler hookedColorList.DidModifyEvent, AddressOf OnProjectColorListModified
            hookedColorList = Nothing
        End If
        If hookedLineWidthList IsNot Nothing Then
            RemoveHandler hookedLineWidthList.DidModifyEvent, AddressOf OnProjectLineWidthListModified
            hookedLineWidthList = Nothing
        End If
        If hookedLinePatternList IsNot Nothing Then
            RemoveHandler hookedLinePatternList.DidModifyEvent, AddressOf OnProjectLinePatternListModified
            hookedLinePatternList = Nothing
        End If
        If hookedWorkPlaneProjection IsNot Nothing Then
            RemoveHandler hookedWorkPlaneProjection.ShowDrawingPlaneChanged, AddressOf OnShowDrawingPlaneChanged
            hookedWorkPlaneProjection = Nothing
        End If
        If deleteKeyMessageFilter IsNot Nothing Then
            deleteKeyMessageFilter.Dispose()
            deleteKeyMessageFilter = Nothing
        End If
        ' Global settings are written only for a normal session. Preview mode leaves the stored
        ' settings as they were.
        If Not startupPreviewMode Then
            Settings.SaveGlobalSettings()
        End If
        ' Minimized windows write nothing, keeping the last stored geometry. Maximized writes only
        ' MODE=1, so the stored normal position and size survive for the next un-maximized start.
        If Me.WindowState <> FormWindowState.Minimized Then
            If Me.WindowState = FormWindowState.Maximized Then
                cIniFile.SetINIString("SYSTEM", "MODE", "1", G_INIFILE)
            Else
                cIniFile.SetINIString("SYSTEM", "MODE", "0", G_INIFILE)
                cIniFile.SetINIString("SYSTEM", "TOP", Me.Top.ToString, G_INIFILE)
                cIniFile.SetINIString("SYSTEM", "LEFT", Me.Left.ToString, G_INIFILE)
                cIniFile.SetINIString("SYSTEM", "WIDTH", Me.Width.ToString, G_INIFILE)
                cIniFile.SetINIString("SYSTEM", "HEIGHT", Me.Height.ToString, G_INIFILE)
            End If
        End If
        Dim panelWidth As Integer = SplitContainer1.Panel2.Width
        ' Ratio of the right panel to the whole form width, e.g. Width 1200 and panel 300 give
        ' 1/(1200/300) = 0.25, stored as "0.25". With panel 0 the division yields 0, which the
        ' guard below keeps out of the file.
        Dim widthRatio As Double = 1 / (Me.Width / panelWidth)
        Dim widthRatioText As String = widthRatio.ToString("0.##")
        ' Mono lays out no hidden SplitContainer: closed from the file screen, its Panel2 reads 0 wide, and the stored ratio stays.
        If panelWidth > 0 Then cIniFile.SetINIString("SYSTEM", "PROWIDTH", widthRatioText, G_INIFILE)
    End Sub

    ''' <summary>
    ''' Opens the block manager as a single owned window. If one already exists and is alive, it is
    ''' re-shown, un-minimized and brought to front instead of creating a second.
    ''' </summary>
    Private Sub ShowBlockManager()
        If startupPreviewMode OrElse myFrame Is Nothing OrElse myFrame.Project Is Nothing Then
            Return
        End If
        If blockManagerForm IsNot Nothing AndAlso Not blockManagerForm.IsDisposed Then
            If Not blockManagerForm.Visible Then
                blockManagerForm.Show(Me)
            End If
            blockManagerForm.WindowState = FormWindowState.Normal
            blockManagerForm.Activate()
            Return
        End If
        ' The form receives the preview loader as a delegate, so it fetches previews through this
        ' form's LoadBlockManagerPreviewsAsync.
        blockManagerForm = New RalveLin.Forms.BlockManagerForm(AddressOf LoadBlockManagerPreviewsAsync)
        AddHandler blockManagerForm.InsertRequested, AddressOf OnBlockManagerInsertRequested
        ' The FormClosed subscription is what clears blockManagerForm, so ShowBlockManager creates
        ' a fresh instance after the user closes it.
        AddHandler blockManagerForm.FormClosed, AddressOf OnBlockManagerFormClosed
        blockManagerForm.Show(Me)
    End Sub

    ''' <summary>
    ''' Detaches both handlers from the closing form. The field is cleared only if it still points
    ''' at that same instance, so a late close of an older form cannot drop a newer one.
    ''' </summary>
    Private Sub OnBlockManagerFormClosed(sender As Object, e As FormClosedEventArgs)
        Dim form = TryCast(sender, RalveLin.Forms.BlockManagerForm)
        If form IsNot Nothing Then
            RemoveHandler form.InsertRequested, AddressOf OnBlockManagerInsertRequested
            RemoveHandler form.FormClosed, AddressOf OnBlockManagerFormClosed
        End If
        If ReferenceEquals(blockManagerForm, form) Then
            blockManagerForm = Nothing
        End If
    End Sub

    Private Sub OnBlockManagerInsertRequested(sender As Object, e As RalveLin.Forms.BlockManagerInsertRequestEventArgs)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then
            Return
        End If
        ' Copied to a local so the IsDisposed check and Hide act on the same instance. The manager
        ' is hidden while the user places the block in the drawing.
        Dim managerForm = blockManagerForm
        If managerForm IsNot Nothing AndAlso Not managerForm.IsDisposed Then
            managerForm.Hide()
        End If
        Try
            ' Copies every placement choice from the request into the insertion options; the
            ' action reads them, not the event args.
            Dim insertOptions = New RalveLin.Actions.BlockManagerInsertionOptions() With {
                .FileName = e.FileName,
                .Explode = e.Explode,
                .ScaleX = e.ScaleX,
                .ScaleY = e.ScaleY,
                .AngleOnScreen = e.AngleOnScreen,
                .FixedAngleDegrees = e.FixedAngleDegrees
            }
            Dim action = New RalveLin.Actions.ConstructBlockManagerInsert(myFrame.Project, insertOptions)
            ' Subscribed before the action is handed to the frame, so its completion, successful
            ' or not, reaches the handler that re-shows the manager.
            AddHandler action.ActionDoneEvent, AddressOf OnBlockManagerInsertionFinished
            myFrame.SetAction(action)
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("ブロックの挿入を開始できませんでした: ") & ex.Message,
                            DialogText.Get("ブロックマネージャー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If the action could not be built or started, no done event will come, so the hidden
            ' manager is shown again right away.
            RestoreBlockManagerAfterInsertion()
        End Try
    End Sub

    Private Sub OnBlockManagerInsertionFinished(ByVal action As RalveLin.Actions.ConstructAction, ByVal success As Boolean)
        ' Unsubscribes first so each action restores the manager at most once, whatever the
        ' success flag.
        RemoveHandler action.ActionDoneEvent, AddressOf OnBlockManagerInsertionFinished

        ' アクション終了イベントはUIスレッドから発生するとは限らないため、
        ' ControlのBeginInvokeでUIスレッドにマーシャルする.
        If Not IsDisposed AndAlso Not Disposing AndAlso IsHandleCreated Then
            ' Skipped when this form is gone or has no handle, because BeginInvoke would throw in
            ' that state.
            BeginInvoke(New MethodInvoker(AddressOf RestoreBlockManagerAfterInsertion))
        End If
    End Sub

    ''' <summary>
    ''' Same re-show steps as ShowBlockManager. Nothing happens if the manager was closed while
    ''' hidden.
    ''' </summary>
    Private Sub RestoreBlockManagerAfterInsertion()
        If blockManagerForm IsNot Nothing AndAlso Not blockManagerForm.IsDisposed Then
            If Not blockManagerForm.Visible Then
                blockManagerForm.Show(Me)
            End If
            blockManagerForm.WindowState = FormWindowState.Normal
            blockManagerForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Tries each handler in order and returns True for the first one that claims the id; False
    ''' tells the caller the id is not handled here.
    ''' </summary>
    Public Function OnCommand(menuId As String) As Boolean Implements ICommandHandler.OnCommand
        If String.Equals(menuId, ShortcutCommandId, StringComparison.Ordinal) Then
            ShowShortcutSettings()
            Return True
        End If
        If ExecuteAutoSaveSettingsCommand(menuId) Then
            Return True
        End If
        If ExecuteSheetMetalCommand(menuId) Then
            Return True
        End If
        If ExecuteModelViewportCommand(menuId) Then
            Return True
        End If
        If String.Equals(menuId, BlockManagerCommandId, StringComparison.Ordinal) Then
            ShowBlockManager()
            Return True
        End If
        If String.Equals(menuId, IfcExportCommandId, StringComparison.Ordinal) Then
            ExportIfcLibrary()
            Return True
        End If
        If String.Equals(menuId, InterferenceCheckCommandId, StringComparison.Ordinal) Then
            ' Called without awaiting, so the command returns at once while the check runs.
            ' OnUpdateCommand disables the command while interferenceCheckRunning is set.
            RunInterferenceCheckAsync()
            Return True
        End If
        ' Purge returns True even without a project, so the id is consumed rather than passed on.
        If String.Equals(menuId, PurgeCommandId, StringComparison.Ordinal) Then
            If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
                RalveLin.Forms.PurgeDialog.ShowPurgeDialog(myFrame.Project, Me)
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mirrors OnCommand's id routing to set the Enabled and Checked state. It returns True only
    ''' for ids this form owns, leaving the state object untouched otherwise.
    ''' </summary>
    Public Function OnUpdateCommand(menuId As String, commandState As RalveLin.UserInterface.CommandState) As Boolean Implements ICommandHandler.OnUpdateCommand
        If String.Equals(menuId, ShortcutCommandId, StringComparison.Ordinal) Then
            commandState.Enabled = True
            Return True
        End If
        If UpdateAutoSaveSettingsCommand(menuId, commandState) Then
            Return True
        End If
        If UpdateSheetMetalCommand(menuId, commandState) Then
            Return True
        End If
        If String.Equals(menuId, "DynamicBlock.EditFaceActions", StringComparison.Ordinal) Then
            Dim session = LicenseManager.CurrentSession
            ' Enabled only for an active license session on the STD or PRO plan. Any other plan or
            ' an inactive session disables it.
            commandState.Enabled = session.IsActive AndAlso (session.Plan = AppLicensePlan.STD OrElse session.Plan = AppLicensePlan.PRO)
            Return True
        End If

        If String.Equals(menuId, BlockManagerCommandId, StringComparison.Ordinal) Then
            commandState.Enabled = myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing
            Return True
        End If

        If String.Equals(menuId, IfcExportCommandId, StringComparison.Ordinal) Then
            Dim selected = GetCurrentSelectedObjects()
            ' IFC export needs a project and a non-empty selection; a Nothing selection counts as
            ' empty.
            commandState.Enabled = myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing AndAlso selected IsNot Nothing AndAlso selected.Count > 0
            Return True
        End If

        Dim viewportLayout As RalveLin.Forms.ModelViewportLayout
        Dim isActiveLayoutCommand As Boolean
        ' Layout commands are enabled only when the active view is a model view. They are checked
        ' only when the host's current layout matches, and the "active layout" variant is never
        ' shown checked.
        If TryGetModelViewportCommand(menuId, viewportLayout, isActiveLayoutCommand) Then
            commandState.Enabled = modelViewportHost IsNot Nothing AndAlso myFrame IsNot Nothing AndAlso TypeOf myFrame.ActiveView Is RalveLin.ModelView
            commandState.Checked = Not isActiveLayoutCommand AndAlso modelViewportHost IsNot Nothing AndAlso modelViewportHost.ViewportLayout = viewportLayout
            Return True
        End If

        If String.Equals(menuId, InterferenceCheckCommandId, StringComparison.Ordinal) Then
            commandState.Enabled = myFrame IsNot Nothing AndAlso Not interferenceCheckRunning
            Return True
        End If

        If String.Equals(menuId, PurgeCommandId, StringComparison.Ordinal) Then
            commandState.Enabled = (myFrame IsNot Nothing) AndAlso (myFrame.Project IsNot Nothing)
            Return True
        End If

        Return False
    End Function

    Public Sub OnSelected(selectedMenu As UserInterface.MenuWithHandler, selected As Boolean) Implements ICommandHandler.OnSelected
    End Sub

    ''' <summary>
    ''' Shows the cursor position in both world and UCS coordinates, converted from millimetres to
    ''' the frame's drawing unit.
    ''' </summary>
    Private Sub CadCanvas1_MouseMove(sender As Object, e As MouseEventArgs) Handles CadCanvas1.MouseMove
        ' The view of the canvas under the cursor (a viewport pane need not be the active view).
        Dim view = CType(sender, ICanvas).GetView()
        If myFrame Is Nothing OrElse view Is Nothing Then
            Return
        End If
        ' Projects the mouse position onto the drawing plane, giving a 3D world point in
        ' millimetres.
        Dim wcsPoint = view.Projection.DrawingPlanePoint(e.Location)
        Dim drawingUnitsForCursor = DrawingUnits.ForFrame(myFrame)
        Dim millimetersPerUnit = DrawingUnits.MillimetersPerUnit(drawingUnitsForCursor)
        Dim unitSymbol = DrawingUnits.Symbol(drawingUnitsForCursor)
        ' Each millimetre value is divided by the unit size and printed with up to five decimals,
        ' trailing zeros dropped. E.g. x=50.8 with 25.4 mm per unit shows "X=2".
        ST_LA4.Text = "WCS (" & unitSymbol & "):  " & "X=" + (wcsPoint.x / millimetersPerUnit).ToString("0.#####") + "  Y=" + (wcsPoint.y / millimetersPerUnit).ToString("0.#####") + "  " & "Z=" + (wcsPoint.z / millimetersPerUnit).ToString("0.#####")
        ' The same world point is converted into the drawing plane's local axes for the UCS
        ' readout.
        Dim point = view.Projection.DrawingPlane.ToLocal(wcsPoint)
        ST_LA5.Text = "UCS (" & unitSymbol & "):  " & "X=" + (point.x / millimetersPerUnit).ToString("0.#####") + "  Y=" + (point.y / millimetersPerUnit).ToString("0.#####") + "  " & "Z=" + (point.z / millimetersPerUnit).ToString("0.#####")
    End Sub

    ''' <summary>
    ''' Tells the active model its default scale changed, then invalidates the view's caches and
    ''' forces an immediate canvas repaint with Refresh.
    ''' </summary>
    Private Sub ToolStripButton8_Click(sender As Object, e As EventArgs) Handles ToolStripButton8.Click
        If myFrame IsNot Nothing AndAlso myFrame.ActiveView IsNot Nothing Then
            Dim model = myFrame.ActiveView.Model
            If model IsNot Nothing Then
                model.NotifyDefaultScaleChanged()
            End If
            myFrame.ActiveView.InvalidateAll()
            If CadCanvas1 IsNot Nothing Then
                CadCanvas1.Invalidate()
                CadCanvas1.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each snap button passes itself and its snap mode to ToggleSnapButton, which owns the toggle
    ''' and the button's checked state.
    ''' </summary>
    Private Sub tbtn_grid_Click(sender As Object, e As EventArgs) Handles tbtn_grid.Click
        ToggleSnapButton(tbtn_grid, SnapModes.Grid)
    End Sub

    Private Sub tbtn_or_Click(sender As Object, e As EventArgs) Handles tbtn_or.Click
        ToggleSnapButton(tbtn_or, SnapModes.OR_POINT)
    End Sub

    Private Sub tbtn_sp_Click(sender As Object, e As EventArgs) Handles tbtn_sp.Click
        ToggleSnapButton(tbtn_sp, SnapModes.SNAP_POINT)
    End Sub

    Private Sub tbtn_on_Click(sender As Object, e As EventArgs) Handles tbtn_on.Click
        ToggleSnapButton(tbtn_on, SnapModes.ON_LINE)
    End Sub

    Private Sub tbtn_cen_Click(sender As Object, e As EventArgs) Handles tbtn_cen.Click
        ToggleSnapButton(tbtn_cen, SnapModes.CENTER)
    End Sub

    Private Sub tbtn_tan_Click(sender As Object, e As EventArgs) Handles tbtn_tan.Click
        ToggleSnapButton(tbtn_tan, SnapModes.TANGENT)
    End Sub

    Private Sub tbtn_in_Click(sender As Object, e As EventArgs) Handles tbtn_in.Click
        ToggleSnapButton(tbtn_in, SnapModes.IN)
    End Sub

    Private Sub tbtn_surf_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbtn_surf.Click
        ToggleSnapButton(tbtn_surf, SnapModes.SURFACE)
    End Sub

    Private Sub ToolStripButton4_Click(sender As Object, e As EventArgs) Handles ToolStripButton4.Click

        If myFrame Is Nothing Then
            Return
        End If

        ' Zoom buttons need a frame but not a project. Each runs a fixed zoom menu id through the
        ' canvas's repeatable-command path.
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Zoom.Total")
    End Sub

    Private Sub ToolStripButton7_Click(sender As Object, e As EventArgs) Handles ToolStripButton7.Click

        If myFrame Is Nothing Then
            Return
        End If

        CadCanvas1.ExecuteRepeatableCommand("MenuId.Zoom.Detail")
    End Sub

    Private Sub ToolStripButton5_Click(sender As Object, e As EventArgs) Handles ToolStripButton5.Click

        If myFrame Is Nothing Then
            Return
        End If

        CadCanvas1.ExecuteRepeatableCommand("MenuId.Zoom.DetailPlus")
    End Sub

    Private Sub ToolStripButton6_Click(sender As Object, e As EventArgs) Handles ToolStripButton6.Click

        If myFrame Is Nothing Then
            Return
        End If

        CadCanvas1.ExecuteRepeatableCommand("MenuId.Zoom.DetailMinus")
    End Sub

    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        If (Me.CadCanvas1 IsNot Nothing) AndAlso (Me.CadCanvas1.Frame IsNot Nothing) Then
            ' Undo goes through the canvas's frame as a command handler. A frame that is not one
            ' is skipped, but the button state and repaint still run.
            Dim h = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
            If h IsNot Nothing Then
                h.OnCommand("MenuId.Edit.Undo")
            End If
            ' Undo availability changed, so the toolbar buttons are refreshed now instead of
            ' waiting for the idle update.
            UpdateUndoRedoButtonEnabled()
            CadCanvas1.Invalidate()
        End If
    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        If (Me.CadCanvas1 IsNot Nothing) AndAlso (Me.CadCanvas1.Frame IsNot Nothing) Then
            Dim h = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
            If h IsNot Nothing Then
                h.OnCommand("MenuId.Edit.Redo")
            End If
            ' Same as undo: refreshes redo/undo availability and repaints after the frame handles
            ' the command.
            UpdateUndoRedoButtonEnabled()
            CadCanvas1.Invalidate()
        End If
    End Sub

    Private Sub ToolStripButton9_Click(sender As Object, e As EventArgs) Handles ToolStripButton9.Click
        If myFrame Is Nothing Then
            Return
        End If
        ' After opening, the selection hook and the line pattern, width and color combos are
        ' rebuilt, so the toolbar follows whichever project the command leaves loaded.
        CadCanvas1.ExecuteRepeatableCommand("MenuId.File.Open")
        HookSelectObjectChanged()
        RefreshLinePatternCombo()
        RefreshLineWidthCombo()
        RefreshColorCombo()
    End Sub

    Private Sub ToolStripButton10_Click(sender As Object, e As EventArgs) Handles ToolStripButton10.Click

        If myFrame Is Nothing Then
            Return
        End If
        ' Same rebuild as Open, since a new document brings its own pattern, width and color
        ' lists.
        CadCanvas1.ExecuteRepeatableCommand("MenuId.File.New")
        HookSelectObjectChanged()
        RefreshLinePatternCombo()
        RefreshLineWidthCombo()
        RefreshColorCombo()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        ExecuteDocumentSave(False)
    End Sub

    ''' <summary>
    ''' saveAs selects the "Save As" id over plain Save. Nothing happens without a project or when
    ''' the frame is not a command handler.
    ''' </summary>
    Private Sub ExecuteDocumentSave(saveAs As Boolean)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then
            Return
        End If

        Dim handler = TryCast(myFrame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand(If(saveAs, "MenuId.File.Save.As", "MenuId.File.Save"))
        End If
    End Sub

    ''' <summary>
    ''' Repeats the direction last chosen from the dropdown, stored in iso_button by the menu items
    ''' below.
    ''' </summary>
    Private Sub ToolStripSplitButton1_ButtonClick(sender As Object, e As EventArgs) Handles ToolStripSplitButton1.ButtonClick
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand(Me.iso_button)
        End If
        Me.CadCanvas1.Invalidate()

    End Sub

    Private Sub TOP_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TOP_ToolStripMenuItem.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.Projection.Direction.FromTop")
        End If
        Me.CadCanvas1.Invalidate()
        ' The id and image are stored after the command runs, so the split button both repeats and
        ' displays the last chosen direction. The other direction items follow the same steps.
        Me.iso_button = "MenuId.Projection.Direction.FromTop"
        ToolStripSplitButton1.Image = TOP_ToolStripMenuItem.Image
    End Sub

    Private Sub FRONT_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FRONT_ToolStripMenuItem.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.Projection.Direction.FromFront")
        End If
        Me.CadCanvas1.Invalidate()
        Me.iso_button = "MenuId.Projection.Direction.FromFront"
        ToolStripSplitButton1.Image = FRONT_ToolStripMenuItem.Image
    End Sub

    Private Sub RIGHT_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RIGHT_ToolStripMenuItem.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.Projection.Direction.FromRight")
        End If
        CadCanvas1.Invalidate()
        Me.iso_button = "MenuId.Projection.Direction.FromRight"
        ToolStripSplitButton1.Image = RIGHT_ToolStripMenuItem.Image
    End Sub

    Private Sub LEFT_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LEFT_ToolStripMenuItem.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.Projection.Direction.FromLeft")
        End If
        Me.CadCanvas1.Invalidate()
        Me.iso_button = "MenuId.Projection.Direction.FromLeft"
        ToolStripSplitButton1.Image = LEFT_ToolStripMenuItem.Image
    End Sub

    Private Sub ISO_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ISO_ToolStripMenuItem.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.Projection.Direction.Isometric")
        End If
        CadCanvas1.Invalidate()
        Me.iso_button = "MenuId.Projection.Direction.Isometric"
        ToolStripSplitButton1.Image = ISO_ToolStripMenuItem.Image
    End Sub

    Private Sub ToolStripButton13_Click(sender As Object, e As EventArgs) Handles ToolStripButton13.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.ViewPoint")
        End If
        Me.CadCanvas1.Invalidate()

    End Sub

    Private Sub ToolStripButton12_Click(sender As Object, e As EventArgs) Handles ToolStripButton12.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.ViewFixPoint")
        End If
        Me.CadCanvas1.Invalidate()
    End Sub

    Private Sub Z_AX1_Click(sender As Object, e As EventArgs) Handles Z_AX1.Click
        Dim handler = TryCast(Me.CadCanvas1.Frame, UserInterface.ICommandHandler)
        If handler IsNot Nothing Then
            handler.OnCommand("MenuId.ZAxisUp")
        End If
        Me.CadCanvas1.Invalidate()
        ' Refreshes the Z-up button after the command so its state follows the frame's new
        ' setting.
        UpdateZAxisUpButton()

    End Sub

    ''' <summary>
    ''' The UCS edit commands have no frame check here. SyncUcsCommandButtons keeps these buttons
    ''' disabled while there is no active projection.
    ''' </summary>
    Private Sub UCS_Z_FILIP_Click(sender As Object, e As EventArgs) Handles UCS_Z_FILIP.Click
        CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsFlipZ")
    End Sub

    Private Sub UCS_X_PT_Click(sender As Object, e As EventArgs) Handles UCS_X_PT.Click
        CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsSetXDirection")
    End Sub

    Private Sub UCS_BASE_Click(sender As Object, e As EventArgs) Handles UCS_BASE.Click
        CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsSetOrigin")
    End Sub
End Class
