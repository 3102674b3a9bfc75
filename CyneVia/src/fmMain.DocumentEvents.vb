' Keeps the main form in step with the open document and with the current selection. Frame and
' project events (open, close, rename, modify, write, save) update the window title, the
' recent-file list, autosave tracking and the active-layer focus. HookSelectObjectChanged
' subscribes to the active selection action, and each selection change re-enables the ribbon
' commands and syncs the color, line width, line pattern and layer combos through the
' TryGetCommon* helpers. The Apply* methods write one attribute to the selected objects inside a
' single undo frame, then re-sync the combos and repaint. Active-layer focus shares
' activeLayerFocusProject, activeLayerTransparencySnapshot and applyingActiveLayerFocus across
' Enable, Apply and Disable, and opening, closing or writing a project turns it off first.
Imports CyneVia.Automation
Imports CyneVia.Ifc
Imports RalveLin
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json
Partial Public Class fmMain
    Inherits KryptonForm
    Implements IHoleEditorHost
    Implements UserInterface.ICommandHandler

    ''' <summary>
    ''' Focus is dropped with no repaint here, because RefreshLoadedViewState repaints the new
    ''' project's views later in this handler.
    ''' </summary>
    Private Sub OnFrameProjectOpened(ByVal theProject As Project, ByVal theFrame As IFrame)
        DisableActiveLayerFocus(False)
        HookDocumentProject(theProject)
        HookProjectLayerState()
        ' A blank project file name becomes Nothing, so UpdateDocumentTitle shows the new-document
        ' marker instead of a path.
        currentDocumentFilePath = NormalizeDocumentFilePath(theProject?.FileName)
        UpdateDocumentTitle()
        ' Once the handle exists, the view refresh is posted so it runs after this event returns.
        ' Before that, BeginInvoke would throw, so the refresh runs inline.
        If IsHandleCreated Then
            BeginInvoke(New Action(AddressOf RefreshLoadedViewState))
        Else
            RefreshLoadedViewState()
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread. It re-posts itself to the UI thread and does nothing once the
    ''' form is disposing, because controls can no longer be touched.
    ''' </summary>
    Private Sub RefreshLoadedViewState()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf RefreshLoadedViewState))
            Return
        End If

        HookWorkPlaneVisibilityChanged()
        SyncWorkPlaneButton()
        SyncUcsCommandButtons()
        SyncPerspectiveToggleButton()
        SetLayer_Now()
        UpdateLayerVisibilityButtonsEnabled()
    End Sub

    ''' <summary>
    ''' Closing always clears the focus overrides and the layer-state hooks. The document hook is
    ''' released only when the closing project is the one hooked, so closing some other project
    ''' leaves the current document wired.
    ''' </summary>
    Private Sub OnFrameProjectClosed(ByVal theProject As Project, ByVal theFrame As IFrame)
        DisableActiveLayerFocus(False)
        UnhookProjectLayerState()
        If Object.ReferenceEquals(hookedDocumentProject, theProject) Then
            HookDocumentProject(Nothing)
        End If
        UpdateLayerVisibilityButtonsEnabled()
    End Sub


    ''' <summary>
    ''' Receives the project's new file name after a rename, so the cached title path follows it.
    ''' </summary>
    Private Sub OnFrameFileNameChanged(ByVal newProjectName As String)
        currentDocumentFilePath = NormalizeDocumentFilePath(newProjectName)
        UpdateDocumentTitle()
    End Sub

    ''' <summary>
    ''' Each modification is passed to autosave tracking before the title is rebuilt.
    ''' </summary>
    Private Sub OnDocumentProjectModified(ByVal sender As Project)
        RecordAutoSaveProjectModification(sender)
        UpdateDocumentTitle()
    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so when the focused project is about to be written, focus is off
    ''' before this handler returns to the writer. Writes of other projects leave focus alone.
    ''' </summary>
    Private Sub OnDocumentProjectWriting(ByVal sender As Project)
        If InvokeRequired Then
            Invoke(New Action(Of Project)(AddressOf OnDocumentProjectWriting), sender)
            Return
        End If
        If Object.ReferenceEquals(sender, activeLayerFocusProject) Then
            DisableActiveLayerFocus()
        End If
    End Sub

    ''' <summary>
    ''' Ignored during startup preview and while the form is disposing. It is marshalled
    ''' synchronously and reacts only to the hooked document, so saves of other projects never touch
    ''' the title or the recent list.
    ''' </summary>
    Private Sub OnDocumentProjectSaved(ByVal sender As Project)
        If startupPreviewMode OrElse IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            Invoke(New Action(Of Project)(AddressOf OnDocumentProjectSaved), sender)
            Return
        End If
        If Not Object.ReferenceEquals(sender, hookedDocumentProject) Then Return

        Try
            Dim savePath As String = NormalizeDocumentFilePath(sender.FileName)
            ' A save that left no file on disk, or has no name, is not added to the recent list.
            If String.IsNullOrWhiteSpace(savePath) OrElse Not File.Exists(savePath) Then Return

            UserInterface.MRUFiles.AddPath(savePath, GetRecentDocumentFileType(savePath))
            currentDocumentFilePath = savePath
            UpdateDocumentTitle()
            ' Global settings are written right away so the recent-file entry persists even if the
            ' app exits without a later settings save.
            Settings.SaveGlobalSettings()

            ' The home page is rebuilt only while it is showing, so its recent list includes the
            ' file just saved.
            If fileHomeView IsNot Nothing AndAlso Not fileHomeView.IsDisposed AndAlso fileHomeView.Visible Then
                ShowFileHomePage()
            End If
        Catch ex As Exception
            ' Any failure is only traced, so an error here never reaches the code that raised the
            ' save event.
            Trace.WriteLine("[IxviTo Recent Save] " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns a full path, with a relative name resolved against the process current directory.
    ''' Blank or whitespace gives Nothing. Names that GetFullPath rejects (bad characters,
    ''' unsupported format, denied access) come back trimmed but otherwise raw, so the title still
    ''' shows something.
    ''' </summary>
    Private Shared Function NormalizeDocumentFilePath(ByVal fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then Return Nothing

        Try
            Return Path.GetFullPath(fileName)
        Catch ex As ArgumentException
            Return fileName.Trim()
        Catch ex As NotSupportedException
            Return fileName.Trim()
        Catch ex As Security.SecurityException
            Return fileName.Trim()
        End Try
    End Function

    ''' <summary>
    ''' The cached path set by the open, rename and save handlers takes priority. Otherwise the
    ''' frame project's file name is normalized on demand, and Nothing means the document has no
    ''' file yet.
    ''' </summary>
    Private Function GetDocumentTitleFilePath() As String
        If Not String.IsNullOrWhiteSpace(currentDocumentFilePath) Then
            Return currentDocumentFilePath
        End If

        If myFrame IsNot Nothing AndAlso myFrame.Project IsNot Nothing Then
            Return NormalizeDocumentFilePath(myFrame.Project.FileName)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' There are three title forms. With no document session, it is the bare program title. With a
    ''' session but no path, the marker from DialogText.Get is appended. Otherwise the path is
    ''' appended in brackets, for example the program title followed by " [" and the full path and
    ''' "]".
    ''' </summary>
    Private Sub UpdateDocumentTitle()
        If Not documentSessionActive Then
            Text = G_PROG_TITLE
            Return
        End If

        Dim savePath As String = GetDocumentTitleFilePath()
        If String.IsNullOrWhiteSpace(savePath) Then
            Text = G_PROG_TITLE & UserInterface.DialogText.Get(" [新規作成]")
            Return
        End If

        Text = G_PROG_TITLE & " [" & savePath & "]"
    End Sub


    ''' <summary>
    ''' Acts only when the frame's active action is a SelectObjectsAction other than the one already
    ''' held. While some other kind of action is active, the previous subscription stays in place.
    ''' </summary>
    Private Sub HookSelectObjectChanged()
        If myFrame IsNot Nothing Then
            Dim currentAction As Actions.Action = myFrame.ActiveAction
            If TypeOf currentAction Is Actions.SelectObjectsAction Then
                Dim selectAction As Actions.SelectObjectsAction = CType(currentAction, Actions.SelectObjectsAction)
                ' The handler is moved rather than added, so at most one selection action ever
                ' calls OnSelectedObjectListChanged. A second subscription would run every update
                ' twice.
                If currentSelectAction IsNot selectAction Then
                    ' アクションが切り替わった場合、前のアクションに登録していたイベントを削除する
                    If currentSelectAction IsNot Nothing Then
                        RemoveHandler currentSelectAction.SelectedObjectListChangedEvent, AddressOf OnSelectedObjectListChanged
                    End If
                    ' 作用素を保持したうえでセレクトイベントを登録
                    currentSelectAction = selectAction
                    AddHandler currentSelectAction.SelectedObjectListChangedEvent, AddressOf OnSelectedObjectListChanged
                    ' The new action may already hold a different selection, so the buttons and
                    ' combos are refreshed at once instead of waiting for its first change event.
                    UpdateEditButtonEnabled()
                    UpdateAttributeCombosForSelectionOrDefaults()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    '''  選択オブジェクトが変わったイベント
    ''' </summary>
    Private Sub OnSelectedObjectListChanged(ByVal sender As Actions.SelectObjectsAction, ByVal selectedObjects As GeoObject.GeoObjectList)
        ' Both updates read the selection back from currentSelectAction, not from the
        ' selectedObjects argument.
        UpdateEditButtonEnabled()
        UpdateAttributeCombosForSelectionOrDefaults()
    End Sub

    ''' <summary>
    ''' With no selection action held, every selection-based command is disabled. The block,
    ''' layout-export and trim items use their own conditions instead of the selection.
    ''' </summary>
    Private Sub UpdateEditButtonEnabled()
        Dim hasSelection As Boolean = False
        Dim selectedSolidCount As Integer = 0
        If currentSelectAction IsNot Nothing Then
            Dim selectedGeoObjects As GeoObject.GeoObjectList = currentSelectAction.GetSelectedObjects
            hasSelection = (selectedGeoObjects.Count > 0)
            selectedSolidCount = CountSelectedSolids(selectedGeoObjects)
        End If
        ' 編集メニュー
        GP2_btnEdit1.Enabled = hasSelection ' 移動
        GP2_btnEdit2.Enabled = hasSelection ' 回転
        GP2_btnEdit4.Enabled = hasSelection ' 削除
        GP2_btnEdit5.Enabled = hasSelection ' 消去
        GP2_btnEdit6.Enabled = hasSelection ' サイズ変更
        GP2_btnEdit7.Enabled = hasSelection
        GP2_btnEdit8.Enabled = hasSelection

        btnARRAY.Enabled = hasSelection '配置
        If _btnblock IsNot Nothing Then
            ' Block insertion depends only on an active view having a model, not on anything being
            ' selected.
            _btnblock.Enabled = myFrame IsNot Nothing AndAlso myFrame.ActiveView IsNot Nothing AndAlso myFrame.ActiveView.Model IsNot Nothing
        End If
        If _btnExportCAD IsNot Nothing Then
            _btnExportCAD.Enabled = hasSelection
        End If
        If _btnExportSVG IsNot Nothing Then
            _btnExportSVG.Enabled = hasSelection
        End If
        If _btnExportIFC IsNot Nothing Then
            _btnExportIFC.Enabled = hasSelection
        End If
        If _btnExportLayout2D IsNot Nothing Then
            _btnExportLayout2D.Enabled = IsLayoutViewActive()
        End If

        ' Boolean solid commands need two or more solids and a non-layout view. For example, two
        ' solids plus one curve enable them, while one solid does not.
        Dim solidCommandEnabled As Boolean = selectedSolidCount >= 2 AndAlso Not IsLayoutViewActive()
        GP3_btnModelEdit1.Enabled = solidCommandEnabled
        GP3_btnModelEdit2.Enabled = solidCommandEnabled
        GP3_btnModelEdit3.Enabled = solidCommandEnabled

        If _trimJoinMenuItem IsNot Nothing Then
            _trimJoinMenuItem.Enabled = IsJoinCommandEnabled()
        End If
        If _trimRemoveOverlapsMenuItem IsNot Nothing Then
            _trimRemoveOverlapsMenuItem.Enabled = IsRemoveOverlappingCurvesCommandEnabled()
        End If
        If _hatchClosedCheckMenuItem IsNot Nothing Then
            _hatchClosedCheckMenuItem.Enabled = hasSelection
        End If

        ' Layout modeling commands get their own enable pass after the selection-based ones are
        ' set.
        UpdateLayoutModelingCommandEnabled()
    End Sub

    ''' <summary>
    ''' Counts by runtime type test, so objects that are not solids are simply skipped. A Nothing
    ''' list counts as 0.
    ''' </summary>
    Private Function CountSelectedSolids(ByVal selectedObjects As GeoObject.GeoObjectList) As Integer
        If selectedObjects Is Nothing Then Return 0

        Dim result As Integer = 0
        For i As Integer = 0 To selectedObjects.Count - 1
            If TypeOf selectedObjects(i) Is GeoObject.Solid Then
                result += 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' An exception from the action is treated the same as having no selection action. Callers
    ''' handle Nothing and an empty list alike.
    ''' </summary>
    Private Function GetCurrentSelectedObjects() As GeoObject.GeoObjectList
        If currentSelectAction Is Nothing Then Return Nothing

        Try
            Return currentSelectAction.GetSelectedObjects()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With nothing selected, the form leaves selected-attribute mode, clears the three mixed flags
    ''' and the gray backgrounds, rebuilds the combos from the project lists, and refreshes the
    ''' layer display. Any selection switches to showing the selection's common attributes.
    ''' </summary>
    Private Sub UpdateAttributeCombosForSelectionOrDefaults()
        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then
            selectedAttributeMode = False
            selectedColorMixed = False
            selectedLineWidthMixed = False
            selectedLinePatternMixed = False
            SetAttributeComboMixedVisuals()
            RefreshLinePatternCombo()
            RefreshLineWidthCombo()
            RefreshColorCombo()
            SetLayer_Now()
            Return
        End If

        selectedAttributeMode = True
        RefreshSelectedAttributeCombos(selectedObjects)
    End Sub

    ''' <summary>
    ''' The project lists are hooked and the combos rebuilt before the indexes are computed, so each
    ''' index refers to the item list the combo actually holds.
    ''' </summary>
    Private Sub RefreshSelectedAttributeCombos(ByVal selectedObjects As GeoObject.GeoObjectList)
        HookProjectColorList()
        HookProjectLineWidthList()
        HookProjectLinePatternList()
        RefreshLinePatternCombo()
        RefreshLineWidthCombo()
        RefreshColorCombo()

        Dim commonColorIndex As Integer = -1
        Dim commonLineWidthIndex As Integer = -1
        Dim commonLinePatternIndex As Integer = -1
        selectedColorMixed = Not TryGetCommonSelectedColorIndex(selectedObjects, commonColorIndex)
        selectedLineWidthMixed = Not TryGetCommonSelectedLineWidthIndex(selectedObjects, commonLineWidthIndex)
        selectedLinePatternMixed = Not TryGetCommonSelectedLinePatternIndex(selectedObjects, commonLinePatternIndex)

        ' These flags stay set while SelectedIndex is assigned, so code that checks them can tell
        ' the change came from here. Finally clears them even if an assignment throws.
        updatingColorCombo = True
        updatingLineWidthCombo = True
        updatingLinePatternCombo = True
        Try
            If hookedColorList IsNot Nothing Then
                ' An index of -1 (mixed or not found) or one past the item count clears the
                ' combo's selection instead of throwing.
                If commonColorIndex >= 0 AndAlso commonColorIndex < CB2.Items.Count Then
                    CB2.SelectedIndex = commonColorIndex
                Else
                    CB2.SelectedIndex = -1
                End If
            End If

            If hookedLineWidthList IsNot Nothing Then
                If commonLineWidthIndex >= 0 AndAlso commonLineWidthIndex < CB1.Items.Count Then
                    CB1.SelectedIndex = commonLineWidthIndex
                Else
                    CB1.SelectedIndex = -1
                End If
            End If

            If hookedLinePatternList IsNot Nothing Then
                If commonLinePatternIndex >= 0 AndAlso commonLinePatternIndex < CB3.Items.Count Then
                    CB3.SelectedIndex = commonLinePatternIndex
                Else
                    CB3.SelectedIndex = -1
                End If
            End If
        Finally
            updatingColorCombo = False
            updatingLineWidthCombo = False
            updatingLinePatternCombo = False
        End Try

        SetAttributeComboMixedVisuals()
        SetLayer_Now()
    End Sub

    ''' <summary>
    ''' Gray ControlLight marks a combo whose attribute differs across the selection, and only in
    ''' selected-attribute mode. For example, two objects with different colors gray CB2, while CB1
    ''' and CB3 stay Window white.
    ''' </summary>
    Private Sub SetAttributeComboMixedVisuals()
        CB2.BackColor = If(selectedAttributeMode AndAlso selectedColorMixed, SystemColors.ControlLight, SystemColors.Window)
        CB1.BackColor = If(selectedAttributeMode AndAlso selectedLineWidthMixed, SystemColors.ControlLight, SystemColors.Window)
        CB3.BackColor = If(selectedAttributeMode AndAlso selectedLinePatternMixed, SystemColors.ControlLight, SystemColors.Window)
        CB2.Invalidate()
        CB1.Invalidate()
        CB3.Invalidate()
    End Sub

    ''' <summary>
    ''' Combo layout is: index 0 for by-layer, index 1 for from-object, and each project color at
    ''' its list position plus 2. The method fails if any object lacks a color. Distinct ColorDef
    ''' instances agree only when both are from-object or both are from-layer. For example, a single
    ''' shared color at list position 3 gives index 5.
    ''' </summary>
    Private Function TryGetCommonSelectedColorIndex(ByVal selectedObjects As GeoObject.GeoObjectList, ByRef commonIndex As Integer) As Boolean
        commonIndex = -1
        If hookedColorList Is Nothing Then Return False

        Dim commonColor As Attribute.ColorDef = Nothing
        Dim hasColor As Boolean = False
        For i As Integer = 0 To selectedObjects.Count - 1
            Dim colorItem As Attribute.IColorDef = TryCast(selectedObjects(i), Attribute.IColorDef)
            If colorItem Is Nothing OrElse colorItem.ColorDef Is Nothing Then Return False
            If Not hasColor Then
                commonColor = colorItem.ColorDef
                hasColor = True
            ElseIf Not Object.ReferenceEquals(commonColor, colorItem.ColorDef) Then
                Dim sameFixed As Boolean = commonColor.Source = Attribute.ColorDef.ColorSource.fromObject AndAlso colorItem.ColorDef.Source = Attribute.ColorDef.ColorSource.fromObject
                Dim sameLayer As Boolean = commonColor.Source = Attribute.ColorDef.ColorSource.fromLayer AndAlso colorItem.ColorDef.Source = Attribute.ColorDef.ColorSource.fromLayer
                If Not sameFixed AndAlso Not sameLayer Then Return False
            End If
        Next

        ' An empty selection never sets hasColor, so it reports no common color.
        If Not hasColor Then Return False
        If commonColor.Source = Attribute.ColorDef.ColorSource.fromLayer Then
            commonIndex = 0
            Return True
        End If
        If commonColor.Source = Attribute.ColorDef.ColorSource.fromObject Then
            commonIndex = 1
            Return True
        End If

        ' A shared color that is not in the project's color list cannot be shown, so it counts as
        ' mixed.
        Dim index As Integer = hookedColorList.FindIndex(commonColor)
        If index < 0 Then Return False
        commonIndex = index + 2
        Return True
    End Function

    ''' <summary>
    ''' Any object without a line width makes the selection mixed. Distinct instances match only
    ''' when both are by-layer. Since ReferenceEquals(Nothing, Nothing) is True, objects whose
    ''' widths are all Nothing agree. That case reaches index 1 unless IsByLayer reports it first.
    ''' </summary>
    Private Function TryGetCommonSelectedLineWidthIndex(ByVal selectedObjects As GeoObject.GeoObjectList, ByRef commonIndex As Integer) As Boolean
        commonIndex = -1
        If hookedLineWidthList Is Nothing Then Return False

        Dim commonLineWidth As Attribute.LineWidth = Nothing
        Dim hasLineWidth As Boolean = False
        For i As Integer = 0 To selectedObjects.Count - 1
            Dim lineWidthItem As Attribute.ILineWidth = TryCast(selectedObjects(i), Attribute.ILineWidth)
            If lineWidthItem Is Nothing Then Return False
            If Not hasLineWidth Then
                commonLineWidth = lineWidthItem.LineWidth
                hasLineWidth = True
            ElseIf Not Object.ReferenceEquals(commonLineWidth, lineWidthItem.LineWidth) Then
                Dim sameByLayer As Boolean = Attribute.LineWidth.IsByLayer(commonLineWidth) AndAlso Attribute.LineWidth.IsByLayer(lineWidthItem.LineWidth)
                If Not sameByLayer Then Return False
            End If
        Next
        If Not hasLineWidth Then Return False
        If Attribute.LineWidth.IsByLayer(commonLineWidth) Then
            commonIndex = 0
            Return True
        End If
        If commonLineWidth Is Nothing Then
            commonIndex = 1
            Return True
        End If
        ' Other widths are placed through FindLineWidthComboIndex, and a negative result counts as
        ' mixed.
        commonIndex = FindLineWidthComboIndex(commonLineWidth)
        Return commonIndex >= 0
    End Function

    ''' <summary>
    ''' Follows the same rules as the line width check: 0 for by-layer, 1 for Nothing, otherwise the
    ''' combo position from FindLinePatternComboIndex.
    ''' </summary>
    Private Function TryGetCommonSelectedLinePatternIndex(ByVal selectedObjects As GeoObject.GeoObjectList, ByRef commonIndex As Integer) As Boolean
        commonIndex = -1
        If hookedLinePatternList Is Nothing Then Return False

        Dim commonLinePattern As Attribute.LinePattern = Nothing
        Dim hasLinePattern As Boolean = False
        For i As Integer = 0 To selectedObjects.Count - 1
            Dim linePatternItem As Attribute.ILinePattern = TryCast(selectedObjects(i), Attribute.ILinePattern)
            If linePatternItem Is Nothing Then Return False
            If Not hasLinePattern Then
                commonLinePattern = linePatternItem.LinePattern
                hasLinePattern = True
            ElseIf Not Object.ReferenceEquals(commonLinePattern, linePatternItem.LinePattern) Then
                Dim sameByLayer As Boolean = Attribute.LinePattern.IsByLayer(commonLinePattern) AndAlso Attribute.LinePattern.IsByLayer(linePatternItem.LinePattern)
                If Not sameByLayer Then Return False
            End If
        Next
        If Not hasLinePattern Then Return False
        If Attribute.LinePattern.IsByLayer(commonLinePattern) Then
            commonIndex = 0
            Return True
        End If
        If commonLinePattern Is Nothing Then
            commonIndex = 1
            Return True
        End If
        commonIndex = FindLinePatternComboIndex(commonLinePattern)
        Return commonIndex >= 0
    End Function

    ''' <summary>
    ''' Matches by instance only. The method fails on an empty list, on any object with no layer, or
    ''' on two different layer instances. On failure commonLayer is reset to Nothing so callers
    ''' never see a partial result.
    ''' </summary>
    Private Function TryGetCommonSelectedLayer(ByVal selectedObjects As GeoObject.GeoObjectList, ByRef commonLayer As Attribute.Layer) As Boolean
        commonLayer = Nothing
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then Return False

        Dim hasLayer As Boolean = False
        For i As Integer = 0 To selectedObjects.Count - 1
            Dim layerItem As Attribute.ILayer = selectedObjects(i)
            If layerItem Is Nothing OrElse layerItem.Layer Is Nothing Then Return False
            If Not hasLayer Then
                commonLayer = layerItem.Layer
                hasLayer = True
            ElseIf Not Object.ReferenceEquals(commonLayer, layerItem.Layer) Then
                commonLayer = Nothing
                Return False
            End If
        Next
        Return hasLayer
    End Function

    ''' <summary>
    ''' All assignments share one undo frame, so a single undo reverts the whole selection. Objects
    ''' without a color are skipped silently. A Nothing color is rejected here, while line width and
    ''' pattern accept Nothing.
    ''' </summary>
    Private Sub ApplyColorToSelectedObjects(ByVal colorDef As Attribute.ColorDef)
        If colorDef Is Nothing OrElse myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return
        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then Return

        Using myFrame.Project.Undo.UndoFrame
            For i As Integer = 0 To selectedObjects.Count - 1
                Dim item As Attribute.IColorDef = TryCast(selectedObjects(i), Attribute.IColorDef)
                If item IsNot Nothing Then
                    item.ColorDef = colorDef
                End If
            Next
        End Using

        ' The combos are re-synced from the same list just edited, so the shown values match what
        ' was written.
        RefreshSelectedAttributeCombos(selectedObjects)
        InvalidateAfterSelectedAttributeChange()
    End Sub

    ''' <summary>
    ''' Nothing is written through as a valid value. It corresponds to combo index 1 when read back.
    ''' </summary>
    Private Sub ApplyLineWidthToSelectedObjects(ByVal lineWidth As Attribute.LineWidth)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return
        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then Return

        Using myFrame.Project.Undo.UndoFrame
            For i As Integer = 0 To selectedObjects.Count - 1
                Dim item As Attribute.ILineWidth = TryCast(selectedObjects(i), Attribute.ILineWidth)
                If item IsNot Nothing Then
                    item.LineWidth = lineWidth
                End If
            Next
        End Using

        RefreshSelectedAttributeCombos(selectedObjects)
        InvalidateAfterSelectedAttributeChange()
    End Sub

    ''' <summary>
    ''' Follows the same undo and refresh steps as the line width method, but for ILinePattern
    ''' objects.
    ''' </summary>
    Private Sub ApplyLinePatternToSelectedObjects(ByVal linePattern As Attribute.LinePattern)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return
        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then Return

        Using myFrame.Project.Undo.UndoFrame
            For i As Integer = 0 To selectedObjects.Count - 1
                Dim item As Attribute.ILinePattern = TryCast(selectedObjects(i), Attribute.ILinePattern)
                If item IsNot Nothing Then
                    item.LinePattern = linePattern
                End If
            Next
        End Using

        RefreshSelectedAttributeCombos(selectedObjects)
        InvalidateAfterSelectedAttributeChange()
    End Sub

    ''' <summary>
    ''' applied becomes True for any non-null item, even one already on the target layer. The result
    ''' is therefore False only when no item could take a layer.
    ''' </summary>
    Private Function ApplyLayerToSelectedObjects(ByVal layer As Attribute.Layer) As Boolean
        If layer Is Nothing OrElse myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return False
        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then Return False

        Dim applied As Boolean = False
        Using myFrame.Project.Undo.UndoFrame
            For i As Integer = 0 To selectedObjects.Count - 1
                Dim item As Attribute.ILayer = selectedObjects(i)
                If item IsNot Nothing Then
                    applied = True
                    ' Objects already on the target layer are not reassigned, so they record no
                    ' change in the undo frame.
                    If Not Object.ReferenceEquals(item.Layer, layer) Then
                        item.Layer = layer
                    End If
                End If
            Next
        End Using
        If Not applied Then Return False

        RefreshSelectedAttributeCombos(selectedObjects)
        InvalidateAfterSelectedAttributeChange()
        Return True
    End Function

    ''' <summary>
    ''' An out-of-range index returns False; for example, index 3 with three layers. In
    ''' selected-attribute mode the selected objects move to the chosen layer. Otherwise the index
    ''' becomes the current layer and is pushed into any running construct command.
    ''' </summary>
    Friend Function ApplyLayerSelectionFromToolbar(ByVal layerIndex As Integer) As Boolean
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return False

        Dim layerList As Attribute.LayerList = myFrame.Project.LayerList
        If layerList Is Nothing OrElse layerIndex < 0 OrElse layerIndex >= layerList.Count Then Return False

        Dim selectedLayer As Attribute.Layer = layerList(layerIndex)
        If selectedLayer Is Nothing Then Return False

        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedAttributeMode AndAlso selectedObjects IsNot Nothing AndAlso selectedObjects.Count > 0 Then
            Return ApplyLayerToSelectedObjects(selectedLayer)
        End If

        Dim workField As csCyneVia = New csCyneVia()
        If Not workField.UpdateLayerByIndex(myFrame, layerIndex, Nothing, Nothing, True, Nothing, Nothing, Nothing) Then Return False
        ApplyCurrentLayerToRunningCommand()
        SetLayer_Now()
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 when there is no layer list or the selected objects are on different layers, so
    ''' the toolbar can show no selection. Without a selection it shows the current layer.
    ''' </summary>
    Friend Function GetToolbarLayerIndex() As Integer
        Dim layerList As Attribute.LayerList = myFrame?.Project?.LayerList
        If layerList Is Nothing Then Return -1

        Dim selectedObjects As GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If selectedAttributeMode AndAlso selectedObjects IsNot Nothing AndAlso selectedObjects.Count > 0 Then
            Dim commonLayer As Attribute.Layer = Nothing
            If TryGetCommonSelectedLayer(selectedObjects, commonLayer) Then
                Return layerList.FindIndex(commonLayer)
            End If
            Return -1
        End If

        ' Outside selected-attribute mode, the toolbar reflects the project's current layer.
        Return layerList.FindIndex(layerList.Current)
    End Function

    ''' <summary>
    ''' Only a running construct action takes the new current layer; other actions are left alone.
    ''' </summary>
    Private Sub ApplyCurrentLayerToRunningCommand()
        If myFrame Is Nothing Then Return
        Dim constructAction As Actions.ConstructAction = TryCast(myFrame.ActiveAction, Actions.ConstructAction)
        If constructAction Is Nothing Then Return

        constructAction.ApplyCurrentLayerToActiveObject()
        If CadCanvas1 IsNot Nothing Then
            CadCanvas1.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Every view of the frame is invalidated, not just the active one, because the edited objects
    ''' may be visible in several views.
    ''' </summary>
    Private Sub InvalidateAfterSelectedAttributeChange()
        If myFrame IsNot Nothing AndAlso myFrame.AllViews IsNot Nothing Then
            For Each view As RalveLin.IView In myFrame.AllViews
                view.InvalidateAll()
            Next
        End If

        If CadCanvas1 IsNot Nothing Then
            CadCanvas1.Invalidate()
        End If
        If PropertiesExplorer1 IsNot Nothing Then
            PropertiesExplorer1.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Asks the canvas frame's command handler for the z-axis-up state. An unsupported command
    ''' leaves the button disabled and unchecked.
    ''' </summary>
    Private Sub UpdateZAxisUpButton()
        If CadCanvas1 Is Nothing OrElse CadCanvas1.Frame Is Nothing Then Return
        Dim handler = TryCast(CadCanvas1.Frame, RalveLin.UserInterface.ICommandHandler)
        If handler Is Nothing Then Return
        Dim state As New RalveLin.UserInterface.CommandState
        Dim supported As Boolean = handler.OnUpdateCommand("MenuId.ZAxisUp", state)
        Z_AX1.Enabled = supported AndAlso state.Enabled
        Z_AX1.Checked = supported AndAlso state.Checked
    End Sub

    ''' <summary>
    ''' Checked is read as the current focus state: a checked button turns focus off and an
    ''' unchecked one turns it on. Each branch sets Checked itself.
    ''' </summary>
    Private Sub AcLayer_not1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AcLayer_not1.Click
        If AcLayer_not1.Checked Then
            DisableActiveLayerFocus()
        Else
            EnableActiveLayerFocus()
        End If
    End Sub

    ''' <summary>
    ''' A project with no layers leaves the button unchecked. Any earlier focus is cleared first, so
    ''' the snapshot and overrides start fresh for this project.
    ''' </summary>
    Private Sub EnableActiveLayerFocus()
        Dim project As Project = myFrame?.Project
        Dim layerList As Attribute.LayerList = project?.LayerList
        If layerList Is Nothing OrElse layerList.Count = 0 Then
            AcLayer_not1.Checked = False
            Return
        End If

        DisableActiveLayerFocus()
        activeLayerFocusProject = project
        activeLayerTransparencySnapshot = New Dictionary(Of Attribute.Layer, Integer)()

        ' The layer list is copied with ToArray before the loop, so the snapshot is built from a
        ' fixed set of layers.
        For Each layer In layerList.ToArray()
            activeLayerTransparencySnapshot(layer) = layer.Transparency
        Next

        AcLayer_not1.Checked = True
        ApplyActiveLayerFocus()
    End Sub

    ''' <summary>
    ''' Returns at once while focus code is already running or when focus is off. If the frame now
    ''' shows another project, focus is dropped instead of applied to the wrong layers.
    ''' </summary>
    Private Sub ApplyActiveLayerFocus()
        If applyingActiveLayerFocus OrElse activeLayerFocusProject Is Nothing OrElse activeLayerTransparencySnapshot Is Nothing Then Return
        If myFrame Is Nothing OrElse Not Object.ReferenceEquals(myFrame.Project, activeLayerFocusProject) Then
            DisableActiveLayerFocus()
            Return
        End If

        ' While this flag is set, DisableActiveLayerFocus returns early, so side effects of
        ' setting an override cannot tear down the state mid-loop.
        applyingActiveLayerFocus = True
        Try
            Dim layerList As Attribute.LayerList = activeLayerFocusProject.LayerList
            Dim activeLayer As Attribute.Layer = layerList.Current
            For Each layer In layerList.ToArray()
                ' Layers added after focus was enabled are snapshotted on first sight, so their
                ' display override is cleared too.
                If Not activeLayerTransparencySnapshot.ContainsKey(layer) Then
                    activeLayerTransparencySnapshot(layer) = layer.Transparency
                End If

                ' The current layer gets a display override of 0 and every other layer gets
                ' InactiveLayerFocusTransparency. Only the override is set; the stored
                ' Transparency stays as it was.
                Dim overrideTransparency As Integer? = If(Object.ReferenceEquals(layer, activeLayer), CInt(0), CInt(InactiveLayerFocusTransparency))
                layer.SetDisplayTransparencyOverride(overrideTransparency)
            Next
        Finally
            applyingActiveLayerFocus = False
        End Try

        RefreshActiveLayerFocusDisplay()
    End Sub

    ''' <summary>
    ''' Does nothing while Enable, Apply or another Disable holds the flag. The Finally block resets
    ''' all focus state even if clearing an override throws. Callers that repaint later pass False.
    ''' </summary>
    Private Sub DisableActiveLayerFocus(Optional refreshDisplay As Boolean = True)
        If applyingActiveLayerFocus Then Return

        Dim snapshot As Dictionary(Of Attribute.Layer, Integer) = activeLayerTransparencySnapshot
        applyingActiveLayerFocus = True
        Try
            AcLayer_not1.Checked = False
            If snapshot IsNot Nothing Then
                For Each kvp In snapshot
                    ' Only the display override is cleared; each layer's stored Transparency,
                    ' including any edit made while focus was on, stays.
                    kvp.Key.SetDisplayTransparencyOverride(Nothing)
                Next
            End If
        Finally
            activeLayerTransparencySnapshot = Nothing
            activeLayerFocusProject = Nothing
            applyingActiveLayerFocus = False
        End Try

        If refreshDisplay Then
            RefreshActiveLayerFocusDisplay()
        End If
    End Sub

    ''' <summary>
    ''' The focused project is used if there is one, otherwise the frame's. Called after Disable has
    ''' cleared the state, it falls back to the frame's project. Every model's display lists are
    ''' cleared so the new transparency is rebuilt.
    ''' </summary>
    Private Sub RefreshActiveLayerFocusDisplay()
        Dim project As Project = If(activeLayerFocusProject, myFrame?.Project)
        If project IsNot Nothing Then
            For i As Integer = 0 To project.GetModelCount() - 1
                project.GetModel(i)?.ClearDisplayLists()
            Next
        End If

        ' A ModelView gets ForceInvalidateAll, any other view gets InvalidateAll, and with no
        ' active view only the canvas is invalidated.
        Dim modelView As RalveLin.ModelView = TryCast(myFrame?.ActiveView, RalveLin.ModelView)
        If modelView IsNot Nothing Then
            modelView.ForceInvalidateAll()
        ElseIf myFrame?.ActiveView IsNot Nothing Then
            myFrame.ActiveView.InvalidateAll()
        Else
            CadCanvas1.Invalidate()
        End If
        ' Update paints at once instead of waiting for the next paint message.
        CadCanvas1.Update()
    End Sub


End Class
