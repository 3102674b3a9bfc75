' Links the main form's viewport-split menu commands and its colour and line-width toolbar combos
' to the project's model. Viewport menu items send their command ID through TryExecuteMenuCommand,
' which maps it to a layout and applies it to modelViewportHost. Each combo has three parts: a
' Hook method that follows the current project's list, a Refresh method that rebuilds the items,
' and a SelectedIndexChanged handler that writes the choice back. While Refresh runs, the
' updatingColorCombo and updatingLineWidthCombo flags stop that write-back. In
' selectedAttributeMode a choice goes to the selected objects; otherwise it sets the project's
' current value and updates the running construct action.
Imports RalveLin.Forms
Imports RalveLin.UserInterface
Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements ICommandHandler

    ''' <summary>
    ''' The command ID is kept in Tag and captured by the click lambda, so every item goes through
    ''' TryExecuteMenuCommand instead of having its own handler.
    ''' </summary>
    Private Function CreateViewportCommandItem(ByVal text As String, ByVal commandId As String) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(text)
        item.Tag = commandId
        AddHandler item.Click, Sub(sender, e) TryExecuteMenuCommand(commandId)
        Return item
    End Function

    ''' <summary>
    ''' Draws a 20x20 outline square split into four quadrants by lines at 9.5 px. The caller owns
    ''' the returned bitmap.
    ''' </summary>
    Private Shared Function CreateModelViewportIcon() As Image
        Dim icon As New Bitmap(20, 20)
        Using g As Graphics = Graphics.FromImage(icon)
            g.Clear(Color.Transparent)
            Using pen As New Pen(Color.Navy, 1.5F)
                g.DrawRectangle(pen, 1, 1, 17, 17)
                g.DrawLine(pen, 9.5F, 1.0F, 9.5F, 18.0F)
                g.DrawLine(pen, 1.0F, 9.5F, 18.0F, 9.5F)
            End Using
        End Using
        Return icon
    End Function

    ''' <summary>
    ''' Two IDs give ModelViewportLayout.Four, so standardFour tells them apart. On an unknown ID it
    ''' returns False and leaves layout unassigned.
    ''' </summary>
    Private Shared Function TryGetModelViewportCommand(ByVal menuId As String, ByRef layout As ModelViewportLayout, ByRef standardFour As Boolean) As Boolean
        standardFour = False
        Select Case menuId
            Case ModelViewportSingleCommandId
                layout = ModelViewportLayout.Single
            Case ModelViewportTwoVerticalCommandId
                layout = ModelViewportLayout.TwoVertical
            Case ModelViewportTwoHorizontalCommandId
                layout = ModelViewportLayout.TwoHorizontal
            Case ModelViewportThreeVerticalCommandId
                layout = ModelViewportLayout.ThreeVertical
            Case ModelViewportThreeHorizontalCommandId
                layout = ModelViewportLayout.ThreeHorizontal
            Case ModelViewportThreeLeftCommandId
                layout = ModelViewportLayout.ThreeLeft
            Case ModelViewportThreeRightCommandId
                layout = ModelViewportLayout.ThreeRight
            Case ModelViewportThreeTopCommandId
                layout = ModelViewportLayout.ThreeTop
            Case ModelViewportThreeBottomCommandId
                layout = ModelViewportLayout.ThreeBottom
            Case ModelViewportFourCommandId
                layout = ModelViewportLayout.Four
            Case ModelViewportStandardFourCommandId
                layout = ModelViewportLayout.Four
                standardFour = True
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Returns False only for unrecognised IDs. A recognised ID returns True even when no model
    ''' view is active or the split fails, and those cases just set a status text.
    ''' </summary>
    Private Function ExecuteModelViewportCommand(ByVal menuId As String) As Boolean
        Dim layout As ModelViewportLayout
        Dim standardFour As Boolean
        If Not TryGetModelViewportCommand(menuId, layout, standardFour) Then
            Return False
        End If
        ' A split needs the host, a frame and an active ModelView.
        If modelViewportHost Is Nothing OrElse myFrame Is Nothing OrElse Not TypeOf myFrame.ActiveView Is RalveLin.ModelView Then
            ST_LA3.Text = RalveLin.UserInterface.DialogText.Get("モデルビューを表示してから画面分割を実行してください")
            Return True
        End If

        Dim result As Boolean
        If standardFour Then
            result = modelViewportHost.ApplyStandardFourViews()
        Else
            result = modelViewportHost.SetLayout(layout)
        End If
        If Not result Then
            ST_LA3.Text = RalveLin.UserInterface.DialogText.Get("モデルビューの分割に失敗しました")
        End If
        ' Each pane's canvas shows the cursor's coordinates in the status bar as CadCanvas1 does (once per canvas).
        For Each paneCanvas In modelViewportHost.ModelViews.Select(Function(v) CType(v.Canvas, CadCanvas)).Where(Function(c) c IsNot CadCanvas1)
            ' Removing before adding keeps exactly one subscription per pane canvas, however often
            ' the layout is reapplied. This loop also runs when the split failed.
            RemoveHandler paneCanvas.MouseMove, AddressOf CadCanvas1_MouseMove
            AddHandler paneCanvas.MouseMove, AddressOf CadCanvas1_MouseMove
        Next
        Return True
    End Function

    ''' <summary>
    ''' Prefers the frame's project and falls back to projectB. Returns Nothing when neither exists,
    ''' and the combos then stay empty.
    ''' </summary>
    Private Function GetProjectColorList() As RalveLin.Attribute.ColorList
        If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
            Return myFrame.Project.ColorList
        ElseIf projectB IsNot Nothing Then
            Return projectB.ColorList
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns White only when GetContrastAvoidColor gives pure black for the active model view's
    ''' background. Otherwise it returns Black, including when no ModelView is active.
    ''' </summary>
    Friend Function GetCadForegroundDisplayColor() As Color
        Dim modelView As RalveLin.ModelView = TryCast(myFrame?.ActiveView, RalveLin.ModelView)
        If modelView IsNot Nothing Then
            Dim foreground As Color = RalveLin.PaintTo3D.GetContrastAvoidColor(modelView.BackgroundColor)
            If foreground.ToArgb() = Color.Black.ToArgb Then Return Color.White
        End If
        Return Color.Black
    End Function

    ''' <summary>
    ''' In selection mode this is the layer shared by all selected objects, or Nothing when their
    ''' layers differ. Outside selection mode it is the project's current layer.
    ''' </summary>
    Private Function GetToolbarPreviewLayer() As RalveLin.Attribute.Layer
        Dim selected As RalveLin.GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedAttributeMode AndAlso selected IsNot Nothing AndAlso selected.Count > 0 Then
            Dim commonLayer As RalveLin.Attribute.Layer = Nothing
            If TryGetCommonSelectedLayer(selected, commonLayer) Then Return commonLayer
            Return Nothing
        End If
        Return myFrame?.Project?.LayerList?.Current
    End Function

    ''' <summary>
    ''' Alpha is forced to 255 so that partly transparent colours still show as solid. A white
    ''' CAD-foreground swatch gets a black outline so it stays visible.
    ''' </summary>
    Private Shared Sub DrawLayerColorSwatch(ByVal graphics As Graphics, ByVal bounds As Rectangle, ByVal layerColor As Color, ByVal isCadForeground As Boolean, ByVal cadForegroundDisplayColor As Color)
        Dim displayColor As Color = If(isCadForeground, cadForegroundDisplayColor, layerColor)
        displayColor = Color.FromArgb(255, displayColor.R, displayColor.G, displayColor.B)
        Using brush As New SolidBrush(displayColor)
            graphics.FillRectangle(brush, bounds)
        End Using
        Dim outline As Color = If(isCadForeground AndAlso displayColor.ToArgb = Color.White.ToArgb, Color.Black, Color.DimGray)
        Using pen As New Pen(outline, 1.0F)
            graphics.DrawRectangle(pen, bounds)
        End Using
    End Sub

    ''' <summary>
    ''' Maps the width to 6 pixels per unit, clamped to 1..8. For example 0.5 gives 3, 2 gives 12
    ''' and is clamped to 8, and 0 or a negative width gives 1.
    ''' </summary>
    Private Shared Function GetLinePreviewPixels(ByVal lineWidth As RalveLin.Attribute.LineWidth) As Single
        If lineWidth Is Nothing Then Return 1.0F
        Return CSng(Math.Max(1.0, Math.Min(8.0, If(lineWidth.Width <= 0, 1.0, lineWidth.Width * 6.0))))
    End Function

    ''' <summary>
    ''' Each dash is scaled by 1.5 and clamped to 1..28: 10 gives 15, 30 gives 45 and is clamped to
    ''' 28, 0.2 gives 0.3 and is raised to 1. An empty or missing pattern leaves the pen solid.
    ''' </summary>
    Private Shared Sub ApplyLinePatternPreview(ByVal pen As Pen, ByVal linePattern As RalveLin.Attribute.LinePattern)
        If linePattern?.Pattern Is Nothing OrElse linePattern.Pattern.Length = 0 Then Return
        Dim dashes(linePattern.Pattern.Length - 1) As Single
        For i As Integer = 0 To dashes.Length - 1
            dashes(i) = CSng(Math.Max(1.0, Math.Min(28.0, linePattern.Pattern(i) * 1.5)))
        Next
        pen.DashPattern = dashes
    End Sub


    ''' <summary>
    ''' The reference check keeps the handler attached once. When the project changes, the old list
    ''' is unhooked first, so its events no longer refresh this combo.
    ''' </summary>
    Private Sub HookProjectColorList()
        Dim projectColorList As RalveLin.Attribute.ColorList = GetProjectColorList()
        If Object.ReferenceEquals(Me.hookedColorList, projectColorList) Then Exit Sub
        If Me.hookedColorList IsNot Nothing Then
            RemoveHandler Me.hookedColorList.DidModifyEvent, AddressOf OnProjectColorListModified
        End If
        Me.hookedColorList = projectColorList
        If Me.hookedColorList IsNot Nothing Then
            AddHandler Me.hookedColorList.DidModifyEvent, AddressOf OnProjectColorListModified
        End If
    End Sub

    ''' <summary>
    ''' Item 0 is ByLayer and item 1 is ByBlock. List entries start at 2, so CurrentIndex 3 selects
    ''' item 5.
    ''' </summary>
    Private Sub RefreshColorCombo()
        HookProjectColorList()
        ' Setting SelectedIndex below fires CB2_SelectedIndexChanged, and this flag makes it
        ' return early instead of writing back to the list.
        Me.updatingColorCombo = True
        Try
            CB2.BeginUpdate()
            CB2.Items.Clear()
            If Me.hookedColorList Is Nothing Then
                CB2.SelectedIndex = -1
            Else
                Dim byLayerItem As New ColorComboItem(RalveLin.Attribute.ColorDef.CDfromLayer)
                CB2.Items.Add(byLayerItem)
                CB2.Items.Add(New ColorComboItem(RalveLin.Attribute.ColorDef.CDfromParent))
                For i As Integer = 0 To Me.hookedColorList.Count - 1
                    Dim colorDef As RalveLin.Attribute.ColorDef = Me.hookedColorList(i)
                    If colorDef Is Nothing Then Continue For
                    CB2.Items.Add(New ColorComboItem(colorDef))
                Next
                Dim currentIndex As Integer = Me.hookedColorList.CurrentIndex
                If Me.hookedColorList.CurrentByLayer Then
                    CB2.SelectedIndex = 0
                ElseIf Me.hookedColorList.CurrentByBlock Then
                    CB2.SelectedIndex = 1
                ElseIf currentIndex >= 0 AndAlso currentIndex + 2 < CB2.Items.Count Then
                    CB2.SelectedIndex = currentIndex + 2
                Else
                    CB2.SelectedIndex = -1
                End If
            End If
        Finally
            ' Runs in Finally so that an exception during the rebuild can't leave the combo in
            ' update mode or block later user selections.
            CB2.EndUpdate()
            Me.updatingColorCombo = False
        End Try
        CB2.Invalidate()
    End Sub

    ''' <summary>
    ''' List changes can come from other threads, so the handler re-posts itself to the UI thread.
    ''' The IsDisposed check drops events that arrive after the form has closed.
    ''' </summary>
    Private Sub OnProjectColorListModified(ByVal sender As Object, ByVal args As EventArgs)
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            BeginInvoke(New Action(Of Object, EventArgs)(AddressOf OnProjectColorListModified), sender, args)
        Else
            ' In selection mode the combos show the selection's attributes, so that refresh
            ' replaces the plain rebuild.
            If Me.selectedAttributeMode Then
                UpdateAttributeCombosForSelectionOrDefaults()
            Else
                RefreshColorCombo()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hook is refreshed first so that the write goes to the list of the project that is
    ''' current now.
    ''' </summary>
    Private Sub CB2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CB2.SelectedIndexChanged
        If Me.updatingColorCombo Then Exit Sub
        HookProjectColorList()
        If Me.hookedColorList Is Nothing Then Exit Sub
        If CB2.SelectedIndex < 0 OrElse CB2.SelectedIndex >= CB2.Items.Count Then Exit Sub

        Dim item As ColorComboItem = TryCast(CB2.Items(CB2.SelectedIndex), ColorComboItem)
        If item Is Nothing Then Exit Sub
        If Me.selectedAttributeMode Then
            ApplyColorToSelectedObjects(item.ColorDef)
        Else
            If item.ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromLayer Then
                Me.hookedColorList.CurrentByLayer = True
            ElseIf item.ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromParent Then
                Me.hookedColorList.CurrentByBlock = True
            Else
                ' Reverses the +2 offset used by RefreshColorCombo.
                Me.hookedColorList.CurrentIndex = CB2.SelectedIndex - 2
            End If
            ApplyCurrentColorToRunningCommand()
            CadCanvas1.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Only a ConstructAction has an object in progress that can take the new current colour. Any
    ''' other action is left unchanged.
    ''' </summary>
    Private Sub ApplyCurrentColorToRunningCommand()
        If myFrame Is Nothing Then Exit Sub
        Dim action = TryCast(myFrame.ActiveAction, RalveLin.Actions.ConstructAction)
        If action Is Nothing Then Exit Sub
        action.ApplyCurrentColorToActiveObject()
        If CadCanvas1 IsNot Nothing Then CadCanvas1.Invalidate()
    End Sub

    ''' <summary>
    ''' Owner-draws the three item kinds. Each branch draws its own focus rectangle and exits.
    ''' </summary>
    Private Sub CB2_DrawItem(sender As Object, e As DrawItemEventArgs) Handles CB2.DrawItem
        e.DrawBackground()

        ' The edit portion shows a greyed placeholder instead of a colour when the selected
        ' objects have different colours.
        If (e.State And DrawItemState.ComboBoxEdit) = DrawItemState.ComboBoxEdit AndAlso Me.selectedAttributeMode AndAlso Me.selectedColorMixed Then
            Using brush As New SolidBrush(SystemColors.ControlLight)
                e.Graphics.FillRectangle(brush, e.Bounds)
            End Using
            TextRenderer.DrawText(e.Graphics, RalveLin.UserInterface.DialogText.Get("複数"), e.Font, e.Bounds, SystemColors.GrayText, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            e.DrawFocusRectangle()
            Exit Sub
        End If

        If e.Index < 0 OrElse e.Index >= CB2.Items.Count Then Exit Sub
        Dim item As ColorComboItem = TryCast(CB2.Items(e.Index), ColorComboItem)
        Dim colorDef As RalveLin.Attribute.ColorDef = If(item Is Nothing, Nothing, item.ColorDef)
        If colorDef Is Nothing Then Exit Sub

        If colorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromLayer Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB2.ForeColor)
            ' The label gets a fixed 58 px so the layer swatch can sit to its right.
            Dim textBounds As New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, 58, e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, "ByLayer", e.Font, textBounds, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            Dim previewLayer = GetToolbarPreviewLayer()
            If previewLayer?.ColorDef IsNot Nothing Then
                Dim swatchSize As Integer = Math.Max(10, e.Bounds.Height - 6)
                ' With a 20 px row the swatch is 14 px high and centred 3 px from the top. Its
                ' width is whatever space remains minus 8, clamped to 10..28.
                Dim swatchBounds As New Rectangle(textBounds.Right + 3, e.Bounds.Top + (e.Bounds.Height - swatchSize) \ 2, Math.Min(28, Math.Max(10, e.Bounds.Right - textBounds.Right - 8)), swatchSize)
                DrawLayerColorSwatch(e.Graphics, swatchBounds, previewLayer.ColorDef.Color, previewLayer.ColorDef.IsCadForegroundColor, GetCadForegroundDisplayColor())
            End If
            e.DrawFocusRectangle()
            Exit Sub
        End If

        If colorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromParent Then
            Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB2.ForeColor)
            TextRenderer.DrawText(e.Graphics, "ByBlock 0", e.Font, e.Bounds, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            e.DrawFocusRectangle()
            Exit Sub
        End If

        Dim bounds As Rectangle = e.Bounds
        ' A 20 px row gives a 28x14 sample inset 3 px from the corner.
        Dim sampleBounds As New Rectangle(
            bounds.Left + 3,
            bounds.Top + 3,
            Math.Max(18, bounds.Height + 8),
            Math.Max(1, bounds.Height - 6))
        Dim displayColor As Color = Color.FromArgb(255, colorDef.Color.R, colorDef.Color.G, colorDef.Color.B)
        ' An entry with ColorNumber 7 is drawn like a CAD-foreground layer colour, so its sample
        ' follows the display colour instead of the stored RGB.
        If item.ColorNumber = 7 Then
            DrawLayerColorSwatch(e.Graphics, sampleBounds, displayColor, True, GetCadForegroundDisplayColor())
        Else
            Using brush As New SolidBrush(displayColor)
                e.Graphics.FillRectangle(brush, sampleBounds)
            End Using
            e.Graphics.DrawRectangle(SystemPens.ControlDark, sampleBounds)
        End If

        Dim textLeft As Integer = sampleBounds.Right + 6
        Dim textBounds2 As New Rectangle(textLeft, bounds.Top, Math.Max(0, bounds.Right - textLeft - 2), bounds.Height)
        Dim textColor2 As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, CB2.ForeColor)
        ' EndEllipsis cuts long names to fit the space right of the sample.
        TextRenderer.DrawText(e.Graphics, item.ColorDef.Name, e.Font, textBounds2, textColor2, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Gives "number : [R,G,B]"; for RGB 10,20,30 with no matching map entry the text is "258 :
    ''' [10,20,30]".
    ''' </summary>
    Private Shared Function FixedColorName(ByVal colorNumber As Integer, ByVal color As Color) As String
        Dim fixedColorNumber As Integer = GetStableIxroVelNumber(colorNumber, color)
        Return fixedColorNumber.ToString() & " : [" & color.R.ToString() & "," & color.G.ToString() & "," & color.B.ToString() & "]"
    End Function

    ''' <summary>
    ''' Alpha is ignored, so colours that differ only in transparency compare equal.
    ''' </summary>
    Private Shared Function SameRgb(ByVal left As Color, ByVal right As Color) As Boolean
        Return left.R = right.R AndAlso left.G = right.G AndAlso left.B = right.B
    End Function

    ''' <summary>
    ''' The map is shared and is loaded from a CSV file on the first call. Later calls reuse it.
    ''' </summary>
    Private Shared Function GetIxroVel(ByVal colorNumber As Integer) As Color
        If ixroVelMap Is Nothing Then
            ixroVelMap = New IxroVel.CsColorMap("ACColorMap.csv")
        End If
        Return ixroVelMap.GET_COLOR(colorNumber, 255)
    End Function

    ''' <summary>
    ''' A linear scan over 1..255 where the first match wins, so an RGB found at several numbers
    ''' gets the lowest. Returns 258 when nothing matches.
    ''' </summary>
    Private Shared Function FindIxroVelNumber(ByVal color As Color) As Integer
        For i As Integer = 1 To 255
            If SameRgb(GetIxroVel(i), color) Then
                Return i
            End If
        Next
        Return 258
    End Function

    ''' <summary>
    ''' Keeps the caller's number when it is in 1..255 and maps to the same RGB. When several
    ''' numbers share a colour, the dialog's choice is therefore kept and not replaced by the lowest
    ''' match.
    ''' </summary>
    Private Shared Function GetStableIxroVelNumber(ByVal colorNumber As Integer, ByVal color As Color) As Integer
        If colorNumber > 0 AndAlso colorNumber <= 255 AndAlso SameRgb(GetIxroVel(colorNumber), color) Then
            Return colorNumber
        End If
        Return FindIxroVelNumber(color)
    End Function

    ''' <summary>
    ''' Reuses an existing entry with the same RGB and adds a named entry only when none is found.
    ''' That entry then becomes current.
    ''' </summary>
    Private Sub SetProjectCurrentColorFromDialogColor(ByVal colorNumber As Integer, ByVal dialogColor As Color)
        HookProjectColorList()
        If Me.hookedColorList Is Nothing Then Exit Sub
        Dim displayColor As Color = Color.FromArgb(255, dialogColor.R, dialogColor.G, dialogColor.B)
        ' A colour the pick adds and its making current are one undo step.
        Dim colorFrame As IDisposable = Me.hookedColorList.Undo?.UndoFrame
        ' Looks up the opaque colour, so a dialog colour that differs only in alpha still matches
        ' an existing entry.
        Dim existingColor As RalveLin.Attribute.ColorDef = Me.hookedColorList.FindColor(displayColor)
        Dim colorIndex As Integer = -1
        If existingColor IsNot Nothing Then
            colorIndex = Me.hookedColorList.FindIndex(existingColor)
        Else
            Dim newColorName As String = FixedColorName(colorNumber, displayColor)
            colorIndex = Me.hookedColorList.AddColor(newColorName, displayColor)
        End If
        If colorIndex >= 0 Then
            ' ByBlock and ByLayer are both cleared so the explicit index takes effect. When the
            ' index is negative, the current setting is left as it was.
            Me.hookedColorList.CurrentByBlock = False
            Me.hookedColorList.CurrentByLayer = False
            Me.hookedColorList.CurrentIndex = colorIndex
        End If
        ' Disposing the frame closes the undo step before the combo rebuild and the canvas
        ' repaint.
        colorFrame?.Dispose()
        RefreshColorCombo()
        ApplyCurrentColorToRunningCommand()
        If CadCanvas1 IsNot Nothing Then CadCanvas1.Invalidate()
    End Sub

    ''' <summary>
    ''' A width counts as default only if it is not positive and its name is blank or one of the
    ''' listed names, compared case-insensitively. Nothing is never treated as default.
    ''' </summary>
    Private Shared Function IsDefaultLineWidth(ByVal lineWidth As RalveLin.Attribute.LineWidth) As Boolean
        If lineWidth Is Nothing Then Return False
        Return lineWidth.Width <= 0 AndAlso
            (String.IsNullOrWhiteSpace(lineWidth.Name) OrElse
            String.Equals(lineWidth.Name, "規定値", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(lineWidth.Name, "Default", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(lineWidth.Name, "Thin", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(lineWidth.Name, "細線", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Index 0 is ByLayer and index 1 (whose item holds Nothing) is ByBlock. After those, the
    ''' search tries a reference match and then any default-equivalent entry, and returns -1 when
    ''' neither is found.
    ''' </summary>
    Private Function FindLineWidthComboIndex(ByVal lineWidth As RalveLin.Attribute.LineWidth) As Integer
        If RalveLin.Attribute.LineWidth.IsByLayer(lineWidth) Then Return 0
        If lineWidth Is Nothing Then Return 1

        For i As Integer = 2 To CB1.Items.Count - 1
            Dim item As LineWidthComboItem = TryCast(CB1.Items(i), LineWidthComboItem)
            If item IsNot Nothing AndAlso Object.ReferenceEquals(item.LineWidth, lineWidth) Then Return i
        Next

        ' Drawing settings and dialogs can hold different LineWidth instances that
        ' represent the same default width. Treat them as one combo entry.
        If IsDefaultLineWidth(lineWidth) Then
            ' Item 1 holds Nothing, which IsDefaultLineWidth rejects, so in effect only real list
            ' entries match here.
            For i As Integer = 1 To CB1.Items.Count - 1
                Dim item As LineWidthComboItem = TryCast(CB1.Items(i), LineWidthComboItem)
                If item IsNot Nothing AndAlso IsDefaultLineWidth(item.LineWidth) Then Return i
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Same project lookup as for colours, so both combos follow the same project.
    ''' </summary>
    Private Function GetProjectLineWidthList() As RalveLin.Attribute.LineWidthList
        If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
            Return myFrame.Project.LineWidthList
        ElseIf projectB IsNot Nothing Then
            Return projectB.LineWidthList
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keeps a single DidModifyEvent subscription on whichever line-width list belongs to the
    ''' current project.
    ''' </summary>
    Private Sub HookProjectLineWidthList()
        Dim projectLineWidthList As RalveLin.Attribute.LineWidthList = GetProjectLineWidthList()
        If Object.ReferenceEquals(Me.hookedLineWidthList, projectLineWidthList) Then Exit Sub
        If Me.hookedLineWidthList IsNot Nothing Then
            RemoveHandler Me.hookedLineWidthList.DidModifyEvent, AddressOf OnProjectLineWidthListModified
        End If
        Me.hookedLineWidthList = projectLineWidthList
        If Me.hookedLineWidthList IsNot Nothing Then
            AddHandler Me.hookedLineWidthList.DidModifyEvent, AddressOf OnProjectLineWidthListModified
        End If
    End Sub

    ''' <summary>
    ''' Unlike the colour combo, items are matched by reference, because entries can be skipped and
    ''' so there is no fixed offset.
    ''' </summary>
    Private Sub RefreshLineWidthCombo()
        HookProjectLineWidthList()
        ' Stops CB1_SelectedIndexChanged from writing the programmatic selection back to the list.
        Me.updatingLineWidthCombo = True
        Try
            CB1.BeginUpdate()
            CB1.Items.Clear()
            If Me.hookedLineWidthList Is Nothing Then
                CB1.SelectedIndex = -1
            Else
                Dim byLayerItem As New LineWidthComboItem(RalveLin.Attribute.LineWidth.LWfromLayer)
                CB1.Items.Add(byLayerItem)
                CB1.Items.Add(New LineWidthComboItem(Nothing))
                Dim defaultAdded As Boolean = False
                For i As Integer = 0 To Me.hookedLineWidthList.Count - 1
                    Dim lineWidth As RalveLin.Attribute.LineWidth = Me.hookedLineWidthList(i)
                    If lineWidth Is Nothing Then Continue For
                    If RalveLin.Attribute.LineWidth.IsByLayer(lineWidth) Then Continue For
                    ' Only the first default-like width becomes an item. FindLineWidthComboIndex
                    ' then maps every default-equivalent instance to that single entry.
                    If IsDefaultLineWidth(lineWidth) Then
                        If defaultAdded Then Continue For
                        defaultAdded = True
                    End If
                    CB1.Items.Add(New LineWidthComboItem(lineWidth))
                Next
                If Me.hookedLineWidthList.CurrentByLayer Then
                    CB1.SelectedIndex = 0
                ElseIf Me.hookedLineWidthList.CurrentByBlock Then
                    CB1.SelectedIndex = 1
                Else
                    CB1.SelectedIndex = FindLineWidthComboIndex(Me.hookedLineWidthList.Current)
                End If
            End If
        Finally
            CB1.EndUpdate()
            Me.updatingLineWidthCombo = False
        End Try
        CB1.Invalidate()
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread and ignores events that arrive after dispose, like the colour
    ''' handler does.
    ''' </summary>
    Private Sub OnProjectLineWidthListModified(ByVal sender As Object, ByVal args As EventArgs)
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            BeginInvoke(New Action(Of Object, EventArgs)(AddressOf OnProjectLineWidthListModified), sender, args)
        Else
            If Me.selectedAttributeMode Then
                UpdateAttributeCombosForSelectionOrDefaults()
            Else
                RefreshLineWidthCombo()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The ByBlock item holds Nothing as its width, so the Nothing test below picks the ByBlock
    ''' mode.
    ''' </summary>
    Private Sub CB1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CB1.SelectedIndexChanged
        If Me.updatingLineWidthCombo Then Exit Sub
        HookProjectLineWidthList()
        If Me.hookedLineWidthList Is Nothing Then Exit Sub
        If CB1.SelectedIndex < 0 OrElse CB1.SelectedIndex >= CB1.Items.Count Then Exit Sub

        Dim item As LineWidthComboItem = TryCast(CB1.Items(CB1.SelectedIndex), LineWidthComboItem)
        If item Is Nothing Then Exit Sub
        If Me.selectedAttributeMode Then
            ApplyLineWidthToSelectedObjects(item.LineWidth)
        Else
            If RalveLin.Attribute.LineWidth.IsByLayer(item.LineWidth) Then
                Me.hookedLineWidthList.CurrentByLayer = True
            ElseIf item.LineWidth Is Nothing Then
                Me.hookedLineWidthList.CurrentByBlock = True
            Else
                Me.hookedLineWidthList.Current = item.LineWidth
            End If

            ApplyCurrentLineWidthToRunningCommand()
            CadCanvas1.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Only a running ConstructAction gets the new current width. Other actions are left unchanged.
    ''' </summary>
    Private Sub ApplyCurrentLineWidthToRunningCommand()
        If myFrame Is Nothing Then Exit Sub
        Dim action = TryCast(myFrame.ActiveAction, RalveLin.Actions.ConstructAction)
        If action Is Nothing Then Exit Sub
        action.ApplyCurrentLineWidthToActiveObject()
        If CadCanvas1 IsNot Nothing Then CadCanvas1.Invalidate()
    End Sub

End Class
