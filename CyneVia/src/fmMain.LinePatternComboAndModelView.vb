' Draws and synchronizes the toolbar combos for line width (CB1) and line pattern (CB3), refreshes
' the CAD view through optional reflection-based helpers, and keeps buttons, the status prompt and
' the document title in step with the frame. CB3 is rebuilt from the project's line pattern list,
' and the form subscribes to that list's change event so outside edits rebuild it too. Selections
' go either to the selected objects or to the list's current pattern, depending on
' selectedAttributeMode. Event subscriptions to the frame, its project, the pattern list and the
' active construct action are swapped through Hook methods that detach the old target before
' attaching the new one, so no handler is attached twice.
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Algebra
Imports RalveLin.Entities
Imports RalveLin.UserInterface
Imports System.Diagnostics.CodeAnalysis
Imports Velopack

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    ''' <summary>
    ''' Owner-draws each CB1 row as one of three kinds: a ByLayer entry with a preview of the
    ''' layer's width, a ByBlock entry when the item or its LineWidth is Nothing, or a line drawn at
    ''' the item's width followed by its display name.
    ''' </summary>
    Private Sub CB1_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles CB1.DrawItem
        e.DrawBackground()

        ' The ComboBoxEdit state marks the closed edit box rather than a dropdown row, so the grey
        ' placeholder appears only there while the open list still shows real widths.
        If (e.State And DrawItemState.ComboBoxEdit) = DrawItemState.ComboBoxEdit AndAlso selectedAttributeMode AndAlso selectedLineWidthMixed Then
            Using backBrush As New SolidBrush(SystemColors.ControlLight)
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using
            TextRenderer.DrawText(e.Graphics, DialogText.Get("複数"), e.Font, e.Bounds, SystemColors.GrayText, TextFormatFlags.VerticalCenter)
            e.DrawFocusRectangle()
            Exit Sub
        End If

        ' Index is -1 when nothing is selected, which leaves only the background drawn.
        If e.Index < 0 OrElse e.Index >= CB1.Items.Count Then Exit Sub
        Dim item As LineWidthComboItem = TryCast(CB1.Items(e.Index), LineWidthComboItem)
        ' An entry that is not a LineWidthComboItem gets a Nothing width and is drawn in the
        ' ByBlock branch.
        Dim lineWidth As Attribute.LineWidth = If(item Is Nothing, Nothing, item.LineWidth)

        If item IsNot Nothing AndAlso Attribute.LineWidth.IsByLayer(lineWidth) Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB1.ForeColor)
            ' The label area is a fixed 55 px, and the layer preview line starts 4 px to its
            ' right.
            Dim textRect As New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, 55, e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, "ByLayer", e.Font, textRect, textColor, TextFormatFlags.VerticalCenter)

            Dim layerWidth As Attribute.LineWidth = GetToolbarPreviewLayer()?.LineWidth
            ' The preview needs the layer from GetToolbarPreviewLayer and at least 8 px of room
            ' past the label, so narrow combos show only the text.
            If layerWidth IsNot Nothing AndAlso e.Bounds.Right > textRect.Right + 8 Then
                Dim y As Single = e.Bounds.Top + e.Bounds.Height / 2.0F
                ' Pen width comes from GetLinePreviewPixels, so thicker widths give thicker
                ' strokes, and flat caps keep the stroke ending at the given x coordinates.
                Using previewPen As New Pen(textColor, GetLinePreviewPixels(layerWidth))
                    previewPen.StartCap = Drawing2D.LineCap.Flat
                    previewPen.EndCap = Drawing2D.LineCap.Flat
                    e.Graphics.DrawLine(previewPen, textRect.Right + 4, y, e.Bounds.Right - 5, y)
                End Using
            End If

            e.DrawFocusRectangle()
        ElseIf lineWidth Is Nothing Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB1.ForeColor)
            TextRenderer.DrawText(e.Graphics, "ByBlock", e.Font, e.Bounds, textColor, TextFormatFlags.VerticalCenter)
            e.DrawFocusRectangle()
        Else
            Dim previewRect As Rectangle = e.Bounds
            ' With bounds at (0,0) and height 20, lineRect is (4,2,38,16), the line runs from x 6
            ' to 40 at y 10, and the name starts at x 49; Math.Max keeps the height at least 1
            ' when rows are 4 px or shorter.
            Dim lineRect As New Rectangle(previewRect.Left + 4, previewRect.Top + 2, 38, Math.Max(1, previewRect.Height - 4))
            Dim linePixels As Single = GetLinePreviewPixels(lineWidth)
            Dim lineY As Single = lineRect.Top + lineRect.Height / 2.0F
            Dim textColor2 As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB1.ForeColor)

            Using p As New Pen(textColor2, linePixels)
                p.StartCap = System.Drawing.Drawing2D.LineCap.Flat
                p.EndCap = System.Drawing.Drawing2D.LineCap.Flat
                e.Graphics.DrawLine(p, CSng(lineRect.Left + 2), lineY, CSng(lineRect.Right - 2), lineY)
            End Using

            Dim dx As Integer = lineRect.Right + 7
            ' Math.Max(0) stops the text rectangle from getting a negative width when the combo is
            ' narrower than the preview area.
            Dim tr As New Rectangle(dx, previewRect.Top, Math.Max(0, previewRect.Right - dx - 2), previewRect.Height)
            TextRenderer.DrawText(e.Graphics, item.DisplayName, e.Font, tr, textColor2, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' The frame's project takes precedence over projectB, and Nothing means neither is available.
    ''' </summary>
    Private Function GetProjectLinePatternList() As Attribute.LinePatternList
        If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
            Return myFrame.Project.LinePatternList
        End If
        If projectB IsNot Nothing Then Return projectB.LinePatternList
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors the row layout built by RefreshLinePatternCombo: 0 is ByLayer, 1 is ByBlock
    ''' (Nothing), and patterns follow from 2; matching is by reference, and -1 (no match) clears
    ''' the selection when assigned to SelectedIndex.
    ''' </summary>
    Private Function FindLinePatternComboIndex(linePattern As Attribute.LinePattern) As Integer
        If Attribute.LinePattern.IsByLayer(linePattern) Then Return 0
        If linePattern Is Nothing Then Return 1
        For i As Integer = 2 To CB3.Items.Count - 1
            Dim item As LinePatternComboItem = TryCast(CB3.Items(i), LinePatternComboItem)
            If item IsNot Nothing AndAlso _
               Object.ReferenceEquals(item.LinePattern, linePattern) Then Return i
        Next
        Return -1
    End Function

    Private Sub HookProjectLinePatternList()
        Dim patternList As Attribute.LinePatternList = GetProjectLinePatternList()
        ' Returning early when the list has not changed keeps the handler from being attached
        ' twice, and also covers the case where both are Nothing.
        If Object.ReferenceEquals(hookedLinePatternList, patternList) Then Exit Sub

        If hookedLinePatternList IsNot Nothing Then
            RemoveHandler hookedLinePatternList.DidModifyEvent, AddressOf OnProjectLinePatternListModified
        End If
        hookedLinePatternList = patternList
        If hookedLinePatternList IsNot Nothing Then
            AddHandler hookedLinePatternList.DidModifyEvent, AddressOf OnProjectLinePatternListModified
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds CB3 from the hooked pattern list and selects the row that matches the list's
    ''' current state.
    ''' </summary>
    Private Sub RefreshLinePatternCombo()
        HookProjectLinePatternList()

        ' The flag makes CB3_SelectedIndexChanged ignore the index changes raised by Clear and by
        ' the SelectedIndex assignments below, so rebuilding never writes back into the list.
        updatingLinePatternCombo = True
        Try
            CB3.BeginUpdate()
            CB3.Items.Clear()

            If hookedLinePatternList Is Nothing Then
                CB3.SelectedIndex = -1
            Else
                CB3.Items.Add(New LinePatternComboItem(Attribute.LinePattern.LPfromLayer))
                CB3.Items.Add(New LinePatternComboItem(Nothing))
                For i As Integer = 0 To hookedLinePatternList.Count - 1
                    Dim pattern As Attribute.LinePattern = hookedLinePatternList(i)
                    ' Nothing and ByLayer entries are skipped because fixed rows 0 and 1 already
                    ' represent them; later indices therefore need not match list positions, which
                    ' is why the lookup scans by reference.
                    If pattern IsNot Nothing AndAlso Not Attribute.LinePattern.IsByLayer(pattern) Then
                        CB3.Items.Add(New LinePatternComboItem(pattern))
                    End If
                Next

                ' CurrentByLayer is tested before CurrentByBlock, so if both are set the ByLayer
                ' row wins.
                If hookedLinePatternList.CurrentByLayer Then
                    CB3.SelectedIndex = 0
                ElseIf hookedLinePatternList.CurrentByBlock Then
                    CB3.SelectedIndex = 1
                Else
                    CB3.SelectedIndex = FindLinePatternComboIndex(hookedLinePatternList.Current)
                End If
            End If
        Finally
            ' Finally ensures that EndUpdate runs and the guard flag is cleared even if filling
            ' the list throws.
            CB3.EndUpdate()
            updatingLinePatternCombo = False
        End Try
        CB3.Invalidate()
    End Sub

    ''' <summary>
    ''' Handles change events on the hooked pattern list by rebuilding CB3, or by refreshing all
    ''' attribute combos when a selection is being edited.
    ''' </summary>
    Private Sub OnProjectLinePatternListModified(sender As Object, args As EventArgs)
        If Me.IsDisposed Then Exit Sub
        ' The event may arrive on another thread, so the call is re-posted to the UI thread with
        ' the same arguments and handled there.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Object, EventArgs)(AddressOf OnProjectLinePatternListModified), sender, args)
            Exit Sub
        End If

        If selectedAttributeMode Then
            UpdateAttributeCombosForSelectionOrDefaults()
        Else
            RefreshLinePatternCombo()
        End If
    End Sub

    ''' <summary>
    ''' Turns a user's choice in CB3 into either an edit of the selected objects or a new current
    ''' pattern for drawing.
    ''' </summary>
    Private Sub CB3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CB3.SelectedIndexChanged
        If updatingLinePatternCombo Then Exit Sub
        ' The list is re-hooked first because the active project may have changed since the combo
        ' was last filled.
        HookProjectLinePatternList()
        If hookedLinePatternList Is Nothing OrElse CB3.SelectedIndex < 0 OrElse CB3.SelectedIndex >= CB3.Items.Count Then Exit Sub

        Dim item As LinePatternComboItem = TryCast(CB3.Items(CB3.SelectedIndex), LinePatternComboItem)
        If item Is Nothing Then Exit Sub

        ' In selection mode the choice changes the selected objects only and leaves the list's
        ' current default untouched.
        If selectedAttributeMode Then
            ApplyLinePatternToSelectedObjects(item.LinePattern)
            Exit Sub
        End If

        ' Reverses the row mapping: the ByLayer sentinel sets CurrentByLayer, Nothing sets
        ' CurrentByBlock, and anything else becomes Current.
        If Attribute.LinePattern.IsByLayer(item.LinePattern) Then
            hookedLinePatternList.CurrentByLayer = True
        ElseIf item.LinePattern Is Nothing Then
            hookedLinePatternList.CurrentByBlock = True
        Else
            hookedLinePatternList.Current = item.LinePattern
        End If

        ApplyCurrentLinePatternToRunningCommand()
        CadCanvas1.Invalidate()
    End Sub

    ''' <summary>
    ''' Only a running ConstructAction receives the new current pattern; other actions and an empty
    ''' frame are left alone.
    ''' </summary>
    Private Sub ApplyCurrentLinePatternToRunningCommand()
        If myFrame Is Nothing Then Exit Sub
        Dim constructAction As ConstructAction = TryCast(myFrame.ActiveAction, ConstructAction)
        If constructAction Is Nothing Then Exit Sub

        constructAction.ApplyCurrentLinePatternToActiveObject()
        If CadCanvas1 IsNot Nothing Then
            CadCanvas1.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Works like CB1_DrawItem, but the preview is a 1 px line dashed by ApplyLinePatternPreview,
    ''' and the swatch is 78 px wide so dash patterns stay readable.
    ''' </summary>
    Private Sub CB3_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles CB3.DrawItem
        e.DrawBackground()

        If (e.State And DrawItemState.ComboBoxEdit) = DrawItemState.ComboBoxEdit AndAlso selectedAttributeMode AndAlso selectedLinePatternMixed Then
            Using backBrush As New SolidBrush(SystemColors.ControlLight)
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using
            TextRenderer.DrawText(e.Graphics, DialogText.Get("複数"), e.Font, e.Bounds, SystemColors.GrayText, TextFormatFlags.VerticalCenter)
            e.DrawFocusRectangle()
            Exit Sub
        End If

        If e.Index < 0 OrElse e.Index >= CB3.Items.Count Then Exit Sub
        Dim item As LinePatternComboItem = TryCast(CB3.Items(e.Index), LinePatternComboItem)
        Dim linePattern As Attribute.LinePattern = If(item Is Nothing, Nothing, item.LinePattern)

        If item IsNot Nothing AndAlso Attribute.LinePattern.IsByLayer(linePattern) Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB3.ForeColor)
            Dim textRect As New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, 55, e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, "ByLayer", e.Font, textRect, textColor, TextFormatFlags.VerticalCenter)

            Dim layerPattern As Attribute.LinePattern = GetToolbarPreviewLayer()?.LinePattern
            If layerPattern IsNot Nothing AndAlso e.Bounds.Right > textRect.Right + 8 Then
                Dim y As Single = e.Bounds.Top + e.Bounds.Height / 2.0F
                Using previewPen As New Pen(textColor, 1.0F)
                    previewPen.StartCap = Drawing2D.LineCap.Flat
                    previewPen.EndCap = Drawing2D.LineCap.Flat
                    ' A flat dash cap stops each dash from getting rounded or extended ends, so
                    ' the gaps keep the lengths set by ApplyLinePatternPreview.
                    previewPen.DashCap = Drawing2D.DashCap.Flat
                    ApplyLinePatternPreview(previewPen, layerPattern)
                    e.Graphics.DrawLine(previewPen, textRect.Right + 4, y, e.Bounds.Right - 5, y)
                End Using
            End If

            e.DrawFocusRectangle()
        ElseIf linePattern Is Nothing Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB3.ForeColor)
            TextRenderer.DrawText(e.Graphics, "ByBlock", e.Font, e.Bounds, textColor, TextFormatFlags.VerticalCenter)
            e.DrawFocusRectangle()
        Else

            Dim previewRect As Rectangle = e.Bounds
            ' For bounds at (0,0) and height 20, lineRect is (4,2,78,16), the dashed line runs
            ' from x 6 to 80 at y 10, and the name starts at x 89.
            Dim lineRect As New Rectangle(previewRect.Left + 4, previewRect.Top + 2, 78, Math.Max(1, previewRect.Height - 4))

            Dim y2 As Single = lineRect.Top + lineRect.Height / 2.0F
            Dim textColor2 As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB3.ForeColor)

            Using p As New Pen(textColor2, 1.0F)
                p.StartCap = Drawing2D.LineCap.Flat
                p.EndCap = Drawing2D.LineCap.Flat
                p.DashCap = Drawing2D.DashCap.Flat
                ApplyLinePatternPreview(p, linePattern)
                e.Graphics.DrawLine(p, CSng(lineRect.Left + 2), y2, CSng(lineRect.Right - 2), y2)
            End Using

            Dim dx As Integer = lineRect.Right + 7
            Dim tr As New Rectangle(dx, previewRect.Top, Math.Max(0, previewRect.Right - dx - 2), previewRect.Height)
            TextRenderer.DrawText(e.Graphics, item.DisplayName, e.Font, tr, textColor2, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            e.DrawFocusRectangle()
        End If
    End Sub

    Private Sub HideUnwantedPropertyEntries()
    End Sub

    ''' <summary>
    ''' Returns the first view in AllViews that is a ModelView, or Nothing when the frame is missing
    ''' or has none.
    ''' </summary>
    Private Function GetFrameModelView() As ModelView
        If myFrame Is Nothing Then Return Nothing

        Dim views() As IView = myFrame.AllViews
        For Each vw In views
            Dim mv As ModelView = TryCast(vw, ModelView)
            If mv IsNot Nothing Then Return mv
        Next
        Return Nothing
    End Function

    Private Sub SetupModelView(mv As ModelView)
        If mv Is Nothing Then Exit Sub
        mv.AllowDrag = True
    End Sub

#Disable Warning IL2075
    ''' <summary>
    ''' Sets AllowDrag through reflection on whatever type the active view has, so views without a
    ''' writable property of that name are skipped.
    ''' </summary>
    Private Sub EnableViewDrag()
        If myFrame Is Nothing OrElse myFrame.ActiveView Is Nothing Then Exit Sub
        Try
            ' ModelView / CanvasView 系
            Dim vw = myFrame.ActiveView
            ' Any exception from the lookup or the setter lands in the empty Catch, and then the
            ' AllowDrop line below is never reached.
            Dim p = vw.GetType().GetProperty("AllowDrag")
            If p IsNot Nothing AndAlso p.CanWrite Then
                p.SetValue(vw, True)
            End If
            ' ビュー側の受信はできるようになる
            CadCanvas1.AllowDrop = True
        Catch
            ' 何もできない環境（Avalonia/Console 等）は黙ってスルー
        End Try
    End Sub
#Enable Warning IL2075

    ''' <summary>
    ''' Clears the active model's display lists, forces the active view's projection to recalculate,
    ''' then repaints the canvas synchronously with Refresh and gives it focus.
    ''' </summary>
    Private Sub RefreshCadView()
        Try
            If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
                Dim mdl As Model = myFrame.Project.GetActiveModel
                TryClearModelDisplayLists(mdl)
                TryForceProjectedModelRecalc(myFrame.ActiveView)
            End If
        Catch
            ' Ignore optional display refresh helpers that are unavailable.
        End Try

        ' Runs outside the Try, so the canvas is repainted even when the optional helpers fail.
        CadCanvas1.Invalidate()
        CadCanvas1.Refresh()
        CadCanvas1.Focus()
    End Sub

    Private Sub TryClearModelDisplayLists(targetModel As Model)
        If targetModel Is Nothing Then Exit Sub

        Try
            ' NonPublic is included so a private method is found too; it is called with no
            ' arguments, and a signature mismatch throws into the Catch.
            Dim method = targetModel.GetType().GetMethod("ClearDisplayLists", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If method IsNot Nothing Then
                method.Invoke(targetModel, Nothing)
            End If
        Catch
            ' Older projects do not need this optional refresh helper.
        End Try
    End Sub

    ''' <summary>
    ''' Reads the view's ProjectedModel property and calls ForceRecalc on it; a missing property,
    ''' null value or missing method each ends the call quietly.
    ''' </summary>
    Private Sub TryForceProjectedModelRecalc(vw As IView)
        If vw Is Nothing Then Exit Sub

        Try
            Dim prop = vw.GetType().GetProperty("ProjectedModel", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If prop Is Nothing Then Exit Sub

            Dim projectedModel = prop.GetValue(vw, Nothing)
            If projectedModel Is Nothing Then Exit Sub

            Dim method = projectedModel.GetType().GetMethod("ForceRecalc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If method IsNot Nothing Then
                method.Invoke(projectedModel, Nothing)
            End If
        Catch
            ' Optional cache invalidation is not supported by every build.
        End Try
    End Sub

    ''' <summary>
    ''' Both buttons stay disabled when there is no frame, project or undo object, or when reading
    ''' the undo state throws.
    ''' </summary>
    Private Sub UpdateUndoRedoButtonEnabled()
        Dim canUndo As Boolean = False
        Dim canRedo As Boolean = False

        Try
            If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing AndAlso myFrame.Project.Undo IsNot Nothing Then
                canUndo = myFrame.Project.Undo.CanUndo
                canRedo = myFrame.Project.Undo.CanRedo
            End If
        Catch
            canUndo = False
            canRedo = False
        End Try

        ToolStripButton2.Enabled = canUndo   'Undo.
        ToolStripButton3.Enabled = canRedo   'Redo.
    End Sub

    ''' <summary>
    ''' Polls several groups of button states at once, so each call it makes runs every time this
    ''' handler fires and should stay cheap.
    ''' </summary>
    Private Sub OnApplicationIdleUpdateUndoRedo(sender As Object, e As EventArgs)
        UpdateUndoRedoButtonEnabled()
        UpdateEditButtonEnabled()
        SyncUcsCommandButtons()
        SyncPerspectiveToggleButton()
        UpdateLayerVisibilityButtonsEnabled()
    End Sub

    Private Function IsLayoutViewActive() As Boolean
        Return myFrame IsNot Nothing AndAlso TypeOf myFrame.ActiveView Is LayoutView
    End Function

    ''' <summary>
    ''' In a layout view, modeling buttons are disabled, while viewpoint and coordinate commands
    ''' stay on only when the frame's command handler reports MenuId.ViewPoint as both handled and
    ''' enabled.
    ''' </summary>
    Private Sub UpdateLayoutModelingCommandEnabled()
        Dim isModelingEnabled As Boolean = Not IsLayoutViewActive()
        Dim enableMenuCoordinateCommands As Boolean = isModelingEnabled

        If Not enableMenuCoordinateCommands AndAlso myFrame IsNot Nothing Then
            Dim handler As UserInterface.ICommandHandler = myFrame
            If handler IsNot Nothing Then
                Dim vpState As New UserInterface.CommandState()
                enableMenuCoordinateCommands = handler.OnUpdateCommand("MenuId.ViewPoint", vpState) AndAlso vpState.Enabled
            End If
        End If

        If _btnBox IsNot Nothing Then _btnBox.Enabled = isModelingEnabled
        If _btnEX IsNot Nothing Then _btnEX.Enabled = isModelingEnabled
        If _btnMEN IsNot Nothing Then _btnMEN.Enabled = isModelingEnabled
        If _btnWP IsNot Nothing Then _btnWP.Enabled = isModelingEnabled
        If _btnSHELL IsNot Nothing Then _btnSHELL.Enabled = isModelingEnabled
        If _btnHOLE IsNot Nothing Then _btnHOLE.Enabled = isModelingEnabled
        If _btnSECTION IsNot Nothing Then _btnSECTION.Enabled = isModelingEnabled
        If _btnFILLET3D IsNot Nothing Then _btnFILLET3D.Enabled = isModelingEnabled
        If _btnMEN3D IsNot Nothing Then _btnMEN3D.Enabled = isModelingEnabled
        ' These two buttons follow the opposite rule and are enabled only while a layout view is
        ' active.
        If _btnExportLayout2D IsNot Nothing Then _btnExportLayout2D.Enabled = IsLayoutViewActive()
        If _btnDrawingViews IsNot Nothing Then _btnDrawingViews.Enabled = IsLayoutViewActive()

        If ToolStripSplitButton1 IsNot Nothing Then ToolStripSplitButton1.Enabled = enableMenuCoordinateCommands
        If viewportSplitButton IsNot Nothing Then viewportSplitButton.Enabled = isModelingEnabled
        If ToolStripButton12 IsNot Nothing Then ToolStripButton12.Enabled = isModelingEnabled
        If ToolStripButton13 IsNot Nothing Then ToolStripButton13.Enabled = enableMenuCoordinateCommands
        If Z_AX1 IsNot Nothing Then Z_AX1.Enabled = isModelingEnabled

        If TOP_ToolStripMenuItem IsNot Nothing Then TOP_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If FRONT_ToolStripMenuItem IsNot Nothing Then FRONT_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If RIGHT_ToolStripMenuItem IsNot Nothing Then RIGHT_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If LEFT_ToolStripMenuItem IsNot Nothing Then LEFT_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If ISO_ToolStripMenuItem IsNot Nothing Then ISO_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If ISO2_ToolStripMenuItem IsNot Nothing Then ISO2_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If ISO3_ToolStripMenuItem IsNot Nothing Then ISO3_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If ISO4_ToolStripMenuItem IsNot Nothing Then ISO4_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands
        If WorkPlane_ToolStripMenuItem IsNot Nothing Then WorkPlane_ToolStripMenuItem.Enabled = enableMenuCoordinateCommands

        ' The model-edit buttons are only forced off here; in modeling mode their state is left as
        ' it was.
        If Not isModelingEnabled Then
            GP3_btnModelEdit1.Enabled = False
            GP3_btnModelEdit2.Enabled = False
            GP3_btnModelEdit3.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The flag makes hooking idempotent, and the current action is hooked and the prompt refreshed
    ''' right away so an action already running is reflected.
    ''' </summary>
    Private Sub HookFrameStatusEvents()
        If myFrame Is Nothing OrElse frameStatusEventsHooked Then Exit Sub

        AddHandler myFrame.ActionStartedEvent, AddressOf OnFrameActionStarted
        AddHandler myFrame.ActionTerminatedEvent, AddressOf OnFrameActionTerminated
        frameStatusEventsHooked = True

        HookStatusConstructAction(TryCast(myFrame.ActiveAction, ConstructAction))
        UpdateStatusPrompt()
    End Sub

    Private Sub UnhookFrameStatusEvents()
        ' The construct action is unhooked even when frame events were never hooked, and the flag
        ' is cleared in every case.
        HookStatusConstructAction(Nothing)

        If myFrame IsNot Nothing AndAlso frameStatusEventsHooked Then
            RemoveHandler myFrame.ActionStartedEvent, AddressOf OnFrameActionStarted
            RemoveHandler myFrame.ActionTerminatedEvent, AddressOf OnFrameActionTerminated
        End If
        frameStatusEventsHooked = False
    End Sub

    ''' <summary>
    ''' Swaps the CurrentInputChanged subscription to the given action; Nothing just detaches the
    ''' previous one.
    ''' </summary>
    Private Sub HookStatusConstructAction(action As ConstructAction)
        If Object.ReferenceEquals(currentStatusConstructAction, action) Then Exit Sub

        If currentStatusConstructAction IsNot Nothing Then
            RemoveHandler currentStatusConstructAction.CurrentInputChanged, AddressOf OnConstructActionCurrentInputChanged
        End If
        currentStatusConstructAction = action
        If currentStatusConstructAction IsNot Nothing Then
            AddHandler currentStatusConstructAction.CurrentInputChanged, AddressOf OnConstructActionCurrentInputChanged
        End If
    End Sub

    Private Sub OnFrameActionStarted(action As Actions.Action)
        HookStatusConstructAction(TryCast(action, ConstructAction))
        UpdateStatusPrompt(action)
    End Sub

    ''' <summary>
    ''' Unhooks only if the finished action is the one being tracked, so ending some other action
    ''' keeps the current subscription.
    ''' </summary>
    Private Sub OnFrameActionTerminated(action As Actions.Action)
        If Object.ReferenceEquals(currentStatusConstructAction, action) Then
            HookStatusConstructAction(Nothing)
        End If
        UpdateStatusPrompt()
    End Sub

    Private Sub OnConstructActionCurrentInputChanged(sender As Object, e As EventArgs)
        UpdateStatusPrompt(TryCast(sender, Actions.Action))
    End Sub

    ''' <summary>
    ''' The prompt comes from the action's StatusPromptResourceId text, then from a construct
    ''' action's CurrentInputResourceId text, then from DefaultStatusPrompt; with no argument, the
    ''' frame's active action is used.
    ''' </summary>
    Private Sub UpdateStatusPrompt(Optional action As Actions.Action = Nothing)
        Dim promptText As String = DefaultStatusPrompt
        Dim promptAction As Actions.Action = action
        If promptAction Is Nothing AndAlso myFrame IsNot Nothing Then
            promptAction = myFrame.ActiveAction
        End If

        Dim actionPrompt As String = ""
        If promptAction IsNot Nothing Then
            actionPrompt = GetStatusInfoText(promptAction.StatusPromptResourceId)
        End If

        If String.IsNullOrWhiteSpace(actionPrompt) Then
            Dim constructAction As ConstructAction = TryCast(promptAction, ConstructAction)
            If constructAction IsNot Nothing Then
                actionPrompt = GetStatusInfoText(constructAction.CurrentInputResourceId)
            End If
        End If

        If Not String.IsNullOrWhiteSpace(actionPrompt) Then
            promptText = actionPrompt
        End If
        ST_LA3.Text = promptText
    End Sub

    ''' <summary>
    ''' Blank text, text starting with "missing string:" and the exact text "null!!!" all count as
    ''' no text, so the caller falls back to the next source.
    ''' </summary>
    Private Function GetStatusInfoText(resourceId As String) As String
        If String.IsNullOrWhiteSpace(resourceId) Then Return ""

        Dim text As String = RalveLin.UserInterface.StringTable.GetString(resourceId,
                                                                             RalveLin.UserInterface.StringTable.Category.StatusInfo)
        If String.IsNullOrWhiteSpace(text) Then Return ""
        If text.StartsWith("missing string:", StringComparison.OrdinalIgnoreCase) Then Return ""
        If String.Equals(text, "null!!!", StringComparison.OrdinalIgnoreCase) Then Return ""
        ' Line breaks become spaces to fit the single-line status label; "Pick\r\npoint" becomes
        ' "Pick  point", because Trim affects only the ends.
        Return text.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Trim()
    End Function

    ''' <summary>
    ''' After hooking, the current project, title and active view are synced at once by calling the
    ''' same handlers the events would call.
    ''' </summary>
    Private Sub HookFrameDocumentEvents()
        If myFrame Is Nothing OrElse frameDocumentEventsHooked Then Exit Sub

        AddHandler myFrame.ProjectOpenedEvent, AddressOf OnFrameProjectOpened
        AddHandler myFrame.ProjectClosedEvent, AddressOf OnFrameProjectClosed
        AddHandler myFrame.FileNameChangedEvent, AddressOf OnFrameFileNameChanged
        AddHandler myFrame.ActiveViewChangedEvent, AddressOf OnFrameActiveViewChanged
        frameDocumentEventsHooked = True

        HookDocumentProject(myFrame.Project)
        UpdateDocumentTitle()
        OnFrameActiveViewChanged(myFrame.ActiveView)
    End Sub

    Private Sub UnhookFrameDocumentEvents()
        HookDocumentProject(Nothing)

        If myFrame IsNot Nothing AndAlso frameDocumentEventsHooked Then
            RemoveHandler myFrame.ProjectOpenedEvent, AddressOf OnFrameProjectOpened
            RemoveHandler myFrame.ProjectClosedEvent, AddressOf OnFrameProjectClosed
            RemoveHandler myFrame.FileNameChangedEvent, AddressOf OnFrameFileNameChanged
            RemoveHandler myFrame.ActiveViewChangedEvent, AddressOf OnFrameActiveViewChanged
        End If
        frameDocumentEventsHooked = False
    End Sub

    ''' <summary>
    ''' An AnimatedView disables the whole ribbon; every view change then re-hooks work-plane
    ''' visibility and re-syncs the buttons that depend on the view.
    ''' </summary>
    Private Sub OnFrameActiveViewChanged(view As IView)
        Dim isAnimatedViewActive As Boolean = TypeOf view Is AnimatedView
        If KryptonRibbon1 IsNot Nothing Then
            KryptonRibbon1.Enabled = Not isAnimatedViewActive
        End If

        HookWorkPlaneVisibilityChanged()
        SyncWorkPlaneButton()
        SyncUcsCommandButtons()
        SyncPerspectiveToggleButton()
        UpdateLayoutModelingCommandEnabled()
        UpdateLayerVisibilityButtonsEnabled()
    End Sub

    ''' <summary>
    ''' Swaps the project-level event subscriptions, and resets auto-save tracking between the
    ''' detach and the attach, including when the new project is Nothing.
    ''' </summary>
    Private Sub HookDocumentProject(project As Project)
        If Object.ReferenceEquals(hookedDocumentProject, project) Then Exit Sub

        If hookedDocumentProject IsNot Nothing Then
            RemoveHandler hookedDocumentProject.ProjectModifiedEvent, AddressOf OnDocumentProjectModified
            RemoveHandler hookedDocumentProject.ProjectWritingEvent, AddressOf OnDocumentProjectWriting
            RemoveHandler hookedDocumentProject.ProjectSavedEvent, AddressOf OnDocumentProjectSaved
        End If
        hookedDocumentProject = project
        ResetAutoSaveProjectTracking(project)
        If hookedDocumentProject IsNot Nothing Then
            AddHandler hookedDocumentProject.ProjectModifiedEvent, AddressOf OnDocumentProjectModified
            AddHandler hookedDocumentProject.ProjectWritingEvent, AddressOf OnDocumentProjectWriting
            AddHandler hookedDocumentProject.ProjectSavedEvent, AddressOf OnDocumentProjectSaved
        End If
    End Sub

End Class
