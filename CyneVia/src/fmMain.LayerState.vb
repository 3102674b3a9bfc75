' Keeps the toolbar's layer indicator in step with the open project and drives the
' layer-visibility buttons and the construction-line and line split buttons of the form.
' HookProjectLayerState subscribes to the project's layer list and the active model view. Their
' events pass through RefreshPicLayerFromLayerState, which moves the work to the UI thread and
' calls SetLayer_Now. SetLayer_Now picks a layer, stores its name, colour and flags in toolbar
' fields, and LAY_LA1_Paint draws from those fields. The split-button handlers remember the last
' chosen mode in a field, refresh the button caption, and start the matching repeatable command on
' CadCanvas1.
Imports RalveLin.Attribute
Imports RalveLin.GeoObject

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler

    ''' <summary>
    ''' Re-subscribes only when the layer list or model view instance has changed. SetLayer_Now
    ''' calls this on every refresh, so the ReferenceEquals checks are what stop the same handler
    ''' being added again and again; without them one change would raise the refresh once per
    ''' earlier call. When there is no frame or no project, the null-conditional chain yields
    ''' Nothing, so the old list is unhooked and nothing new is hooked.
    ''' </summary>
    Private Sub HookProjectLayerState()
        Dim layerList As LayerList = CType(myFrame, RalveLin.FrameImpl)?.Project?.LayerList
        If layerList Is Nothing Then layerList = Nothing
        If Not ReferenceEquals(hookedLayerList, layerList) Then
            If hookedLayerList IsNot Nothing Then
                RemoveHandler hookedLayerList.LayerStateChangedEvent, AddressOf OnProjectLayerStateChanged
            End If
            hookedLayerList = layerList
            If hookedLayerList IsNot Nothing Then
                AddHandler hookedLayerList.LayerStateChangedEvent, AddressOf OnProjectLayerStateChanged
            End If
        End If

        ' TryCast gives Nothing when the active view is not a ModelView, so the form then listens
        ' to no view until a later call sees a ModelView.
        Dim modelView As RalveLin.ModelView = TryCast(CType(myFrame, RalveLin.FrameImpl)?.ActiveView, RalveLin.ModelView)
        If Not ReferenceEquals(hookedLayerModelView, modelView) Then
            If hookedLayerModelView IsNot Nothing Then
                RemoveHandler hookedLayerModelView.LayerVisibilityChangedEvent, AddressOf OnModelViewLayerVisibilityChanged
            End If
            hookedLayerModelView = modelView
            If hookedLayerModelView IsNot Nothing Then
                AddHandler hookedLayerModelView.LayerVisibilityChangedEvent, AddressOf OnModelViewLayerVisibilityChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops both subscriptions and clears the fields, so a later HookProjectLayerState treats both
    ''' sources as new and adds its handlers again.
    ''' </summary>
    Private Sub UnhookProjectLayerState()
        If hookedLayerList IsNot Nothing Then
            RemoveHandler hookedLayerList.LayerStateChangedEvent, AddressOf OnProjectLayerStateChanged
            hookedLayerList = Nothing
        End If
        If hookedLayerModelView IsNot Nothing Then
            RemoveHandler hookedLayerModelView.LayerVisibilityChangedEvent, AddressOf OnModelViewLayerVisibilityChanged
            hookedLayerModelView = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles layer-list changes in two independent steps: active layer focus is re-applied only
    ''' when the list belongs to activeLayerFocusProject, and not while applyingActiveLayerFocus is
    ''' set, so a change raised while focus is being applied does not start it again.
    ''' </summary>
    Private Sub OnProjectLayerStateChanged(sender As LayerList, changedLayer As Layer)
        If ReferenceEquals(activeLayerFocusProject?.LayerList, sender) AndAlso Not applyingActiveLayerFocus Then
            ApplyActiveLayerFocus()
        End If

        Dim currentLayer = CType(myFrame, RalveLin.FrameImpl)?.Project?.LayerList?.Current
        ' A Nothing changedLayer is taken as a change that may affect any layer and always
        ' refreshes; otherwise only a change to the project's current layer refreshes the toolbar.
        If changedLayer Is Nothing OrElse ReferenceEquals(changedLayer, currentLayer) Then
            RefreshPicLayerFromLayerState()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same filter as the layer-list handler; isVisible is not used because SetLayer_Now
    ''' reads the visibility again from the layer infos.
    ''' </summary>
    Private Sub OnModelViewLayerVisibilityChanged(sender As RalveLin.ModelView, changedLayer As Layer, isVisible As Boolean)
        Dim currentLayer = CType(myFrame, RalveLin.FrameImpl)?.Project?.LayerList?.Current
        If changedLayer Is Nothing OrElse ReferenceEquals(changedLayer, currentLayer) Then
            RefreshPicLayerFromLayerState()
        End If
    End Sub

    ''' <summary>
    ''' May be reached from any thread through the layer events. Nothing is done once the form is
    ''' disposing or disposed. Off the UI thread, BeginInvoke queues this same method and returns
    ''' without waiting; the queued call passes the InvokeRequired check and runs SetLayer_Now on
    ''' the UI thread.
    ''' </summary>
    Private Sub RefreshPicLayerFromLayerState()
        If Me.IsDisposed OrElse Me.Disposing Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf RefreshPicLayerFromLayerState))
            Return
        End If

        SetLayer_Now()
    End Sub

    ''' <summary>
    ''' Re-hooks first, so a project or view swapped since the last call starts delivering events
    ''' from now on. The target layer is the layer shared by every selected object when
    ''' selectedAttributeMode is on and something is selected; otherwise it is the project's current
    ''' layer. When the selected objects lie on different layers, the indicator shows a fixed
    ''' placeholder label with no swatch and no icons.
    ''' </summary>
    Friend Sub SetLayer_Now()
        HookProjectLayerState()
        Dim selected As GeoObjectList = GetCurrentSelectedObjects()
        Dim targetLayer As Layer = Nothing
        If selectedAttributeMode AndAlso selected IsNot Nothing AndAlso selected.Count > 0 Then
            If Not TryGetCommonSelectedLayer(selected, targetLayer) Then
                Me.LAY_IC1.Image = Nothing
                Me.LAY_IC2.Image = Nothing
                ' The old bitmap is detached from the label before it is disposed, so the label
                ' never holds a disposed image.
                Dim oldLayerImage As Image = Me.LAY_LA1.Image
                Me.LAY_LA1.Image = Nothing
                If oldLayerImage IsNot Nothing Then oldLayerImage.Dispose()
                Me.LAY_LA1.Padding = New Padding(0)
                Me.LAY_LA1.Text = ""
                toolbarLayerDisplayName = "複数"
                ' With no swatch, LAY_LA1_Paint starts the text at x = 2 and draws only the
                ' placeholder name.
                toolbarLayerDisplayHasSwatch = False
                Me.LAY_LA1.Invalidate()
                CB1.Invalidate()
                CB2.Invalidate()
                CB3.Invalidate()
                Return
            End If
        Else
            targetLayer = CType(myFrame, RalveLin.FrameImpl)?.Project?.LayerList?.Current
        End If

        ' When no layer can be resolved, the method returns and the previous toolbar display stays
        ' as it was.
        If targetLayer Is Nothing Then Return
        ' Layer infos are matched to the target by position. If FindIndex returns 2, the loop
        ' keeps the first info whose Index is 2. When no info matches, the method returns at the
        ' next check and the display stays unchanged.
        Dim csCAD As New csCyneVia
        Dim objLayerInfo As csCyneVia.LayerInfo = Nothing
        Dim layerIndex As Integer = CType(myFrame, RalveLin.FrameImpl).Project.LayerList.FindIndex(targetLayer)
        For Each obj As csCyneVia.LayerInfo In csCAD.GetCurrentLayerInfos(myFrame)
            If obj.Index = layerIndex Then
                objLayerInfo = obj
                Exit For
            End If
        Next
        If objLayerInfo Is Nothing Then Return

        ' The visibility and lock icons are chosen directly from the flags of the matched
        ' LayerInfo.
        If objLayerInfo.IsVisible Then
            Me.LAY_IC1.Image = My.Resources.ON16
        Else
            Me.LAY_IC1.Image = My.Resources.OFF16
        End If

        If objLayerInfo.IsLocked Then
            Me.LAY_IC2.Image = My.Resources.Rock_on16
        Else
            Me.LAY_IC2.Image = My.Resources.Rock_off16
        End If

        ' LAY_LA1 draws its name and swatch in LAY_LA1_Paint instead of through Image and Text.
        ' Any leftover image is detached and disposed, and the text is emptied so nothing is drawn
        ' twice.
        Dim oldImage As Image = Me.LAY_LA1.Image
        Me.LAY_LA1.Image = Nothing
        Me.LAY_LA1.Padding = New Padding(0)
        If oldImage IsNot Nothing Then oldImage.Dispose()
        Me.LAY_LA1.Text = ""

        ' These fields are the only input LAY_LA1_Paint reads; the Invalidate calls that follow
        ' make the controls repaint with the new values.
        toolbarLayerDisplayName = objLayerInfo.Name
        toolbarLayerDisplayColor = objLayerInfo.LayerColor
        toolbarLayerDisplayIsCadForeground = objLayerInfo.LayerColorIsCadForeground
        toolbarLayerDisplayHasSwatch = True
        Me.LAY_LA1.Invalidate()
        CB1.Invalidate()
        CB2.Invalidate()
        CB3.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns a new 16x14 transparent bitmap that the caller owns and must dispose. The swatch
    ''' fills a 13x11 rectangle at (1,1), which leaves 1 pixel free at the left and top and 2 pixels
    ''' at the right and bottom. It uses the same DrawLayerColorSwatch as the toolbar paint, so both
    ''' look alike.
    ''' </summary>
    Friend Shared Function CreateLayerColorSwatch(layerColor As Color, isCadForeground As Boolean, cadForegroundDisplayColor As Color) As Bitmap
        Dim swatch As New Bitmap(16, 14)
        Using g As Graphics = Graphics.FromImage(swatch)
            g.Clear(Color.Transparent)
            DrawLayerColorSwatch(g, New Rectangle(1, 1, 13, 11), layerColor, isCadForeground, cadForegroundDisplayColor)
        End Using
        Return swatch
    End Function

    ''' <summary>
    ''' Draws the swatch and the layer name itself. The swatch height is the client height minus 4,
    ''' clamped to 8..12. For example, a 22-pixel label gives 18, clamped to 12, drawn at y = (22 -
    ''' 12) \ 2 = 5. The swatch is 15 wide at x = 2, so its Right is 17 and the text starts at 22.
    ''' </summary>
    Private Sub LAY_LA1_Paint(sender As Object, e As PaintEventArgs) Handles LAY_LA1.Paint
        Dim textLeft As Integer = 2
        If toolbarLayerDisplayHasSwatch Then
            Dim swatchHeight As Integer = Math.Max(8, Math.Min(12, Me.LAY_LA1.ClientSize.Height - 4))
            Dim swatchBounds As New Rectangle(2, (Me.LAY_LA1.ClientSize.Height - swatchHeight) \ 2, 15, swatchHeight)
            DrawLayerColorSwatch(e.Graphics, swatchBounds, toolbarLayerDisplayColor, toolbarLayerDisplayIsCadForeground, GetCadForegroundDisplayColor())
            textLeft = swatchBounds.Right + 5
        End If

        ' The text width is the rest of the label minus a 2-pixel right margin, clamped at 0. For
        ' example, a 100-pixel label with a swatch gives 100 - 22 - 2 = 76. EndEllipsis trims
        ' names that do not fit.
        Dim textBounds As New Rectangle(textLeft, 0, Math.Max(0, Me.LAY_LA1.ClientSize.Width - textLeft - 2), Me.LAY_LA1.ClientSize.Height)
        TextRenderer.DrawText(e.Graphics, toolbarLayerDisplayName, Me.LAY_LA1.Font, textBounds, Me.LAY_LA1.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' The frame itself serves as the command handler, so commands and their enabled states come
    ''' from it; with no frame this is Nothing.
    ''' </summary>
    Private Function GetFrameCommandHandler() As RalveLin.UserInterface.ICommandHandler
        Return myFrame
    End Function

    ''' <summary>
    ''' Runs the command first, then refreshes the layer indicator, the button states and the
    ''' canvas, so each of them reads the state after the change. With no handler, nothing runs and
    ''' nothing refreshes.
    ''' </summary>
    Private Sub ExecuteLayerVisibilityCommand(commandId As String)
        Dim handler As RalveLin.UserInterface.ICommandHandler = GetFrameCommandHandler()
        If handler Is Nothing Then Return
        handler.OnCommand(commandId)
        SetLayer_Now()
        UpdateLayerVisibilityButtonsEnabled()
        Me.CadCanvas1?.Invalidate()
    End Sub

    ''' <summary>
    ''' A button is enabled only when OnUpdateCommand reports the command as handled and the
    ''' filled-in state says Enabled. AndAlso skips the state when the command is not handled, so an
    ''' unhandled command leaves its button disabled. With no handler, both buttons are disabled.
    ''' </summary>
    Private Sub UpdateLayerVisibilityButtonsEnabled()
        Dim handler As RalveLin.UserInterface.ICommandHandler = GetFrameCommandHandler()
        If handler Is Nothing Then
            Me.btn_LayerALL_ON.Enabled = False
            Me.btn_LayerALL_OFF.Enabled = False
            Return
        End If

        Dim layerShowAllState As New RalveLin.UserInterface.CommandState
        Me.btn_LayerALL_ON.Enabled = handler.OnUpdateCommand(LayerShowAllCommandId, layerShowAllState) AndAlso layerShowAllState.Enabled
        Dim layerShowCurrentOnlyState As New RalveLin.UserInterface.CommandState
        Me.btn_LayerALL_OFF.Enabled = handler.OnUpdateCommand(LayerShowCurrentOnlyCommandId, layerShowCurrentOnlyState) AndAlso layerShowCurrentOnlyState.Enabled
    End Sub

    Private Sub btn_LayerALL_ON_Click(sender As Object, e As EventArgs) Handles btn_LayerALL_ON.Click
        ExecuteLayerVisibilityCommand(LayerShowAllCommandId)
    End Sub

    ''' <summary>
    ''' The OFF button runs the show-current-only command, so it keeps the current layer visible
    ''' instead of hiding every layer.
    ''' </summary>
    Private Sub btn_LayerALL_OFF_Click(sender As Object, e As EventArgs) Handles btn_LayerALL_OFF.Click
        ExecuteLayerVisibilityCommand(LayerShowCurrentOnlyCommandId)
    End Sub

    ''' <summary>
    ''' The main part of the split button repeats whatever construction-line mode was chosen last
    ''' from its menu.
    ''' </summary>
    Private Sub KLine_MainClick(sender As Object, e As EventArgs)
        StartKLineCommand(_currentKLineMode)
    End Sub

    ''' <summary>
    ''' Each menu item stores its mode before updating the caption and starting the command. The
    ''' stored mode is what KLine_MainClick and UpdateKLineButtonCaption read, so it has to be set
    ''' first.
    ''' </summary>
    Private Sub mKLine1_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine1
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine2_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine2
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine3_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine3
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine4_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine4
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine5_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine5
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine6_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine6
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine7_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine7
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine8_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine8
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine9_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine9
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine10_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine10
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine11_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine11
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    Private Sub mKLine12_Click(sender As Object, e As EventArgs)
        _currentKLineMode = KLineMode.KLine12
        UpdateKLineButtonCaption()
        StartKLineCommand(_currentKLineMode)
    End Sub

    ''' <summary>
    ''' Maps each construction-line mode to one command id that CadCanvas1 runs as a repeatable
    ''' command. Nothing runs while myFrame is Nothing, and a mode without a case does nothing.
    ''' </summary>
    Private Sub StartKLineCommand(mode As KLineMode)
        Select Case mode
            Case KLineMode.KLine1
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.Cross")
                End If
            Case KLineMode.KLine2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.Horizontal")
                End If
            Case KLineMode.KLine3
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.Vertical")
                End If
            Case KLineMode.KLine4
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.TwoPointAngle")
                End If
            Case KLineMode.KLine5
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.Angle")
                End If
            Case KLineMode.KLine6
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.RelativeAngle")
                End If
            Case KLineMode.KLine7
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.PointTangent")
                End If
            Case KLineMode.KLine8
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.TwoTangents")
                End If
            Case KLineMode.KLine9
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.FixedReferenceParallel")
                End If
            Case KLineMode.KLine10
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.MovingReferenceParallel")
                End If
            Case KLineMode.KLine11
                If myFrame IsNot Nothing Then
                    ' The last two modes are not drawing tools: one removes all construction lines
                    ' and the other toggles their visibility, yet they start through the same
                    ' repeatable-command path.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.DeleteAll")
                End If
            Case KLineMode.KLine12
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DraftLine.ToggleVisible")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns early when the split button has not been created. For a known mode, it sets the same
    ''' first text line, clears the second line, and sets the mode's large image and tooltip text.
    ''' For a mode without a case, the text and image stay as they were and the tooltip gets an
    ''' empty heading and description.
    ''' </summary>
    Private Sub UpdateKLineButtonCaption()
        If _btnKLine Is Nothing Then Return

        Dim heading As String = ""
        Dim description As String = ""
        Select Case _currentKLineMode
            Case KLineMode.KLine1
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_クロス48
                heading = RibbonText.Text("Label.Cross")
                description = RibbonText.Text("Tip.DrawHorizontalAndVerticalConstructionLinesThroughTheSelectedPoint")
            Case KLineMode.KLine2
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_水平48
                heading = RibbonText.Text("Label.Horizontal")
                description = RibbonText.Text("Tip.DrawAHorizontalConstructionLineThroughTheSelectedPoint")
            Case KLineMode.KLine3
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_垂直48
                heading = RibbonText.Text("Label.Vertical")
                description = RibbonText.Text("Tip.DrawAVerticalConstructionLineThroughTheSelectedPoint")
            Case KLineMode.KLine4
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_２点48
                heading = RibbonText.Text("Label.TwoPoints")
                description = RibbonText.Text("Tip.DrawAConstructionLineThroughTwoSelectedPoints")
            Case KLineMode.KLine5
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_角度48
                heading = RibbonText.Text("Label.Angle")
                description = RibbonText.Text("Tip.DrawAConstructionLineAtAnAbsoluteAngleThroughTheSelectedPoint")
            Case KLineMode.KLine6
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_参照角度48
                heading = RibbonText.Text("Label.RelativeAngle")
                description = RibbonText.Text("Tip.DrawAConstructionLineAtAnAngleRelativeToTheSelectedObject")
            Case KLineMode.KLine7
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_点と接物48
                heading = RibbonText.Text("Label.PointAndTangent")
                description = RibbonText.Text("Tip.DrawAConstructionLineThroughAPointAndTangentToAnObject")
            Case KLineMode.KLine8
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_接物と接物48
                heading = RibbonText.Text("Label.TwoTangents")
                description = RibbonText.Text("Tip.DrawAConstructionLineTangentToTwoObjects")
            Case KLineMode.KLine9
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_基準固定48
                heading = RibbonText.Text("Label.OffsetFromReference")
                description = RibbonText.Text("Tip.DrawALineParallelToTheSelectedReferenceObject")
            Case KLineMode.KLine10
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線_基準移動48
                heading = RibbonText.Text("Label.OffsetFromLastLine")
                description = RibbonText.Text("Tip.DrawAParallelLineAndUseTheNewLineAsTheNext")
            Case KLineMode.KLine11
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線削除48
                heading = RibbonText.Text("Label.DeleteConstructionLines")
                description = RibbonText.Text("Tip.DeleteAllConstructionLinesInTheDrawing")
            Case KLineMode.KLine12
                _btnKLine.TextLine1 = RibbonText.Text("Label.Construction")
                _btnKLine.TextLine2 = ""
                _btnKLine.ImageLarge = My.Resources.下書き線表示非表示48
                heading = RibbonText.Text("Label.ShowHide")
                description = RibbonText.Text("Tip.ShowOrHideConstructionLines")
        End Select
        ' Tooltips are switched on every time, so even a mode without a case shows the tooltip
        ' with empty text.
        With _btnKLine.ToolTipValues
            .Heading = heading
            .Description = description
            .EnableToolTips = True
        End With
    End Sub

    ''' <summary>
    ''' The main part of the line split button repeats the last line mode chosen from its menu, as
    ''' the construction-line button does.
    ''' </summary>
    Private Sub Line_MainClick(sender As Object, e As EventArgs)
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine1_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line1
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine2_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line2
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine3_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line3
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine4_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line4
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine5_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line5
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine6_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line6
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine7_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line7
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine8_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line8
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine9_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line9
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine10_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line10
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine11_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line11
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine12_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line12
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mLine13_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.Line13
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    ''' <summary>
    ''' The centre-mark and centre-between items share the line split button and its stored mode
    ''' with the numbered line modes.
    ''' </summary>
    Private Sub mCenterMark_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.CenterMark
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    Private Sub mCenterBetween_Click(sender As Object, e As EventArgs)
        _currentLineMode = LineMode.CenterBetween
        UpdateLineButtonCaption()
        StartLineCommand(_currentLineMode)
    End Sub

    ''' <summary>
    ''' Maps each line mode to its command id and runs it on CadCanvas1 as a repeatable command,
    ''' only while myFrame is set. Line12 starts the MultiLine command instead of a Line
    ''' sub-command, and a mode without a case does nothing.
    ''' </summary>
    Private Sub StartLineCommand(mode As LineMode)
        Select Case mode
            Case LineMode.Line1
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.TwoPoints")
                End If
            Case LineMode.Line2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.RPoint")
                End If
            Case LineMode.Line3
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.PointLengthAngle")
                End If
            Case LineMode.Line4
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.PointTangent")
                End If
            Case LineMode.Line5
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.TwoTangents")
                End If
            Case LineMode.Line6
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.TangentAngle")
                End If
            Case LineMode.Line7
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.MiddlePerp")
                End If
            Case LineMode.Line8
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.BisectAngle")
                End If
            Case LineMode.Line9
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.ParallelDist")
                End If
            Case LineMode.Line10
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.ParallelPoint")
                End If
            Case LineMode.Line11
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.PointPerp")
                End If
            Case LineMode.Line12
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.MultiLine")
                End If
            Case LineMode.CenterMark
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.CenterMark")
                End If
            Case LineMode.CenterBetween
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Line.CenterBetween")
                End If
        End Select
    End Sub

End Class
