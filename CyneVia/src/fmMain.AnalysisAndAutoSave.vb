' Gates the analysis features behind the license plan and builds the Analysis ribbon tab. It opens
' analysis windows, reusing them by dimension and kind, and applies 2D simplification results to
' the model. It also runs the auto-save timer, folder setting and change tracking. Ribbon clicks
' go through EnsureAnalysisLicense before a window is created or reactivated, and new windows are
' hooked via RegisterAnalysisWindow; analysisButtons, analysisWindows and materialsWindow are the
' shared state UpdateAnalysisLicenseState acts on. Auto-save compares a change revision with a
' snapshot revision, and InitializeAutoSaveSystem and ShutdownAutoSaveSystem set up and tear down
' its timer and settings hook.
Imports System.IO
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Analysis
Imports RalveLin.Forms
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface
Imports Path = System.IO.Path
Partial Public Class fmMain
    Inherits KryptonForm
    Implements RalveLin.IHoleEditorHost, RalveLin.UserInterface.ICommandHandler

    ''' <summary>
    ''' Built once from the default shortcut profile's bindings, so membership tests against the
    ''' default keys are hash lookups.
    ''' </summary>
    Private Shared ReadOnly DefaultShortcutKeys As New HashSet(Of Keys)(ShortcutProfile.Defaults().Bindings.Keys)
    ''' <summary>
    ''' Compared case-insensitively, so an extension written as "STEP" or "Dxf" matches the
    ''' lowercase entries.
    ''' </summary>
    Private Shared ReadOnly FreeRestrictedExportFormats As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "dxf", "dwg", "jww", "step", "stp", "obj", "svg", "p21", "sfc", "ifc"
    }

    ''' <summary>
    ''' An inactive session, or any plan other than STD or PRO, yields False.
    ''' </summary>
    Private Function IsAnalysisAllowed() As Boolean
        Dim session As LicenseSession = LicenseManager.CurrentSession
        Return session.IsActive AndAlso
               (session.Plan = AppLicensePlan.STD OrElse session.Plan = AppLicensePlan.PRO)
    End Function

    ''' <summary>
    ''' Called at every analysis entry point and again after each modal dialog returns, since the
    ''' license can change while a dialog is open. On refusal it first resyncs buttons and windows,
    ''' then shows the notice unless startupPreviewMode is set.
    ''' </summary>
    Private Function EnsureAnalysisLicense() As Boolean
        If IsAnalysisAllowed() Then Return True
        UpdateAnalysisLicenseState()
        If Not startupPreviewMode Then
            MessageBox.Show(Me,
                            DialogText.Get("解析機能はSTD・Proライセンスで使用できます。"),
                            DialogText.Get("ライセンス機能制限"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Enables or disables every registered analysis button. When analysis is not allowed, it hides
    ''' the open analysis and materials windows without closing them, so they can be shown again
    ''' later. It also cancels an active source or beam pick action through OnEscape.
    ''' </summary>
    Private Sub UpdateAnalysisLicenseState()
        Dim allowed As Boolean = IsAnalysisAllowed()
        For Each button As KryptonRibbonGroupButton In analysisButtons
            button.Enabled = allowed
        Next
        ' materialsWindow is appended and may be Nothing, which is why the loop checks for Nothing
        ' and for disposal before hiding.
        For Each window As Form In analysisWindows.Values.Concat(New Form() {materialsWindow})
            If window IsNot Nothing AndAlso Not window.IsDisposed AndAlso Not allowed Then window.Hide()
        Next
        If Not allowed Then
            ' With the null-conditional access, a missing frame gives Nothing here, and both
            ' TypeOf tests are then False.
            Dim action As RalveLin.Actions.Action = DirectCast(myFrame, FrameImpl)?.ActiveAction
            If TypeOf action Is AnalysisSourcePickAction OrElse TypeOf action Is AnalysisBeamPickAction Then
                action.OnEscape()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only newly created windows are registered; reused windows skip this, so the handler is
    ''' attached once per window.
    ''' </summary>
    Private Sub RegisterAnalysisWindow(window As Form)
        AddHandler window.VisibleChanged, AddressOf OnAnalysisWindowVisibleChanged
    End Sub

    Private Sub InitializeAnalysisRibbon()
        Dim tab As New KryptonRibbonTab With {.Text = RibbonText.Text("Label.Analysis")}
        Dim setupGroup As New KryptonRibbonGroup With {.TextLine1 = RibbonText.Text("Label.Setup")}
        Dim twoDimensionGroup As New KryptonRibbonGroup With {.TextLine1 = RibbonText.Text("Label.2DAnalysis")}
        Dim threeDimensionGroup As New KryptonRibbonGroup With {.TextLine1 = RibbonText.Text("Label.3DAnalysis")}
        tab.Groups.AddRange({setupGroup, twoDimensionGroup, threeDimensionGroup})
        KryptonRibbon1.RibbonTabs.Add(tab)

        AddAnalysisButton(setupGroup, RibbonText.Text("Label.Materials"), RibbonText.Text("Label.Register"), AddressOf OpenAnalysisMaterials, My.Resources.材料リスト登録48, My.Resources.材料リスト登録24)
        AddAnalysisButton(setupGroup, RibbonText.Text("Label.Geometry"), RibbonText.Text("Label.Simplify"), AddressOf OpenAnalysisSimplification, My.Resources.図形単純化48, My.Resources.図形単純化24)

        Dim groupIndex As Integer = 0
        ' Each iteration copies the dimension into a fresh local, so the lambdas below capture 2
        ' for the first group and 3 for the second.
        For Each entry As (Group As KryptonRibbonGroup, Dimension As Integer) In {(twoDimensionGroup, 2), (threeDimensionGroup, 3)}
            Dim dimension As Integer = entry.Dimension
            ' Both branches add the same six kinds in the same order; groupIndex only picks the 2D
            ' or 3D icon set.
            If groupIndex = 0 Then
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Mesh"), "", Sub() OpenAnalysis(dimension, "mesh"), My.Resources.メッシュ2D48, My.Resources.メッシュ2D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Stress"), "", Sub() OpenAnalysis(dimension, "stress"), My.Resources.応力解析2D48, My.Resources.応力解析2D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Thermal"), "", Sub() OpenAnalysis(dimension, "thermal"), My.Resources.熱解析2D48, My.Resources.熱解析2D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Beam"), "", Sub() OpenAnalysis(dimension, "beam"), My.Resources.梁計算48, My.Resources.梁計算24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Truss"), "", Sub() OpenAnalysis(dimension, "truss"), My.Resources.トラス2D48, My.Resources.トラス2D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Frame"), "", Sub() OpenAnalysis(dimension, "frame"), My.Resources.ラーメン2D48, My.Resources.ラーメン2D24)
            Else
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Mesh"), "", Sub() OpenAnalysis(dimension, "mesh"), My.Resources.メッシュ3D48, My.Resources.メッシュ3D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Stress"), "", Sub() OpenAnalysis(dimension, "stress"), My.Resources.応力解析3D48, My.Resources.応力解析3D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Thermal"), "", Sub() OpenAnalysis(dimension, "thermal"), My.Resources.熱解析3D48, My.Resources.熱解析3D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Beam"), "", Sub() OpenAnalysis(dimension, "beam"), My.Resources.梁計算3D48, My.Resources.梁計算3D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Truss"), "", Sub() OpenAnalysis(dimension, "truss"), My.Resources.トラス3D48, My.Resources.トラス3D24)
                AddAnalysisButton(entry.Group, RibbonText.Text("Label.Frame"), "", Sub() OpenAnalysis(dimension, "frame"), My.Resources.ラーメン3D48, My.Resources.ラーメン3D24)
            End If
            groupIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' A button's initial Enabled state comes from the license at creation time, and adding it to
    ''' analysisButtons lets UpdateAnalysisLicenseState toggle it later. Each button sits alone in a
    ''' triple fixed at Large size.
    ''' </summary>
    Private Sub AddAnalysisButton(group As KryptonRibbonGroup, title As String, subtitle As String, handler As EventHandler, Optional imageLarge As Image = Nothing, Optional imageSmall As Image = Nothing)
        Dim button As New KryptonRibbonGroupButton With {
            .TextLine1 = title,
            .TextLine2 = subtitle,
            .ButtonType = GroupButtonType.Push,
            .ImageLarge = imageLarge,
            .ImageSmall = imageSmall,
            .Enabled = IsAnalysisAllowed()
        }
        analysisButtons.Add(button)
        AddHandler button.Click, handler

        Dim triple As New KryptonRibbonGroupTriple With {
            .MinimumSize = GroupItemSize.Large,
            .MaximumSize = GroupItemSize.Large
        }
        triple.Items.Add(button)
        ' The first button added to a group supplies the group's image, with the large image
        ' preferred and the small one used when the large is Nothing.
        If group.Items.Count = 0 Then group.Image = If(button.ImageLarge, button.ImageSmall)
        group.Items.Add(triple)
    End Sub

    ''' <summary>
    ''' Keeps a single materials window: an existing undisposed instance is shown if hidden and
    ''' activated instead of creating another.
    ''' </summary>
    Private Sub OpenAnalysisMaterials(sender As Object, e As EventArgs)
        If Not EnsureAnalysisLicense() Then Return
        Try
            If materialsWindow IsNot Nothing AndAlso Not materialsWindow.IsDisposed Then
                If Not materialsWindow.Visible Then materialsWindow.Show(Me)
                materialsWindow.Activate()
                Return
            End If
            Dim window As New AnalysisMaterialsForm
            ' If LoadCatalog fails, the new form is disposed and the error rethrown to the outer
            ' handler, so materialsWindow is only assigned after a successful load.
            Try
                window.LoadCatalog(Nothing)
            Catch
                window.Dispose()
                Throw
            End Try
            materialsWindow = window
            RegisterAnalysisWindow(window)
            window.Show(Me)
        Catch ex As Exception
            MessageBox.Show(Me,
                            DialogText.Get("材料リストを開けませんでした。") & vbCrLf & ex.Message,
                            DialogText.Get("解析"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OpenAnalysisSimplification(sender As Object, e As EventArgs)
        ' Requires a project. The dialog is preset to its 2D choice when the non-empty selection
        ' consists only of curves or planar faces owned directly by a model.
        If Not EnsureAnalysisLicense() OrElse
           DirectCast(myFrame, FrameImpl)?.Project Is Nothing Then Return
        Using dialog As New AnalysisSimplifyForm
            Dim selected As GeoObjectList = GetCurrentSelectedObjects()
            If selected IsNot Nothing AndAlso selected.Count > 0 Then
                Dim selectedObjects = selected.Cast(Of IGeoObject)()
                ' AndAlso binds tighter than OrElse, so this reads: a curve, or a face that is
                ' owned by a Model and has a PlaneSurface.
                If selectedObjects.All(Function(obj As IGeoObject) TypeOf obj Is ICurve OrElse
                                                               TypeOf obj Is Face AndAlso
                                                               TypeOf CType(obj, Face).Owner Is Model AndAlso
                                                               TypeOf CType(obj, Face).Surface Is PlaneSurface) Then
                    dialog.SelectTwoDimensional()
                End If
            End If
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Rechecked because the license may have lapsed while the modal dialog was open.
            If Not EnsureAnalysisLicense() Then Return
            ' The 2D simplification is handled in this form; any other command id chosen in the
            ' dialog runs on the canvas as a repeatable command.
            If dialog.CommandId = "Analysis.Simplify2D" Then
                OpenAnalysisSimplification2D()
            Else
                CadCanvas1.ExecuteRepeatableCommand(dialog.CommandId)
            End If
        End Using
    End Sub

    Private Sub OpenAnalysisSimplification2D()
        If Not EnsureAnalysisLicense() Then Return
        Try
            Dim selectedObjects As GeoObjectList = GetCurrentSelectedObjects()
            ' An empty selection is turned into an exception so the outer Catch reports it in the
            ' same message box as other failures.
            If selectedObjects Is Nothing OrElse selectedObjects.Count = 0 Then
                Throw New ArgumentException(DialogText.Get("CADで対象の2次元輪郭を選択してから実行してください。小穴を省略する場合は外周も一緒に選択してください。"))
            End If

            Dim project As Project = DirectCast(myFrame, FrameImpl).Project
            Dim model As Model = DirectCast(myFrame, FrameImpl).ActiveView.Model
            Dim sources As IGeoObject() = selectedObjects.Cast(Of IGeoObject)().ToArray()
            ' Rejects block references, solids, and faces that are not planar faces owned by a
            ' model; only such top-level items can be removed from the model directly.
            If sources.Any(Function(item As IGeoObject) TypeOf item Is BlockRef OrElse
                                                      TypeOf item Is Solid OrElse
                                                      TypeOf item Is Face AndAlso
                                                      Not (TypeOf CType(item, Face).Owner Is Model AndAlso
                                                           TypeOf CType(item, Face).Surface Is PlaneSurface)) Then
                Throw New ArgumentException(DialogText.Get("モデルに配置した輪郭または単独の平面の面を選択してください。ブロックやソリッドの内部要素は、先にコピー・分解してから指定してください。"))
            End If

            Using dialog As New AnalysisSimplify2DForm
                ' Any DidChangeEvent on a source while the dialog is open sets this flag. The
                ' handlers are removed in Finally, so they are detached even if SetSource or
                ' ShowDialog throws.
                Dim sourceChanged As Boolean = False
                Dim handleSourceChanged As ChangeDelegate =
                    Sub()
                        sourceChanged = True
                    End Sub
                For Each geoObject As IGeoObject In sources
                    AddHandler geoObject.DidChangeEvent, handleSourceChanged
                Next
                Dim result As DialogResult
                Try
                    dialog.SetSource(sources)
                    result = dialog.ShowDialog(Me)
                Finally
                    For Each geoObject As IGeoObject In sources
                        RemoveHandler geoObject.DidChangeEvent, handleSourceChanged
                    Next
                End Try
                If result <> DialogResult.OK Then Return
                If Not EnsureAnalysisLicense() Then Return

                Dim simplified As AnalysisSimplify2DResult = dialog.Prepared
                If simplified Is Nothing OrElse Not simplified.Changed Then Return
                ' Aborts if a source changed, the project was replaced, or a source is no longer
                ' owned by the model captured before the dialog, for example after deletion. The
                ' preview would otherwise be applied to stale geometry.
                If sourceChanged OrElse
                   Not Object.ReferenceEquals(DirectCast(myFrame, FrameImpl).Project, project) OrElse
                   sources.Any(Function(item As IGeoObject) Not Object.ReferenceEquals(item.Owner, model)) Then
                    Throw New InvalidOperationException(DialogText.Get("対象の図形が変更されました。選択し直してください。"))
                End If

                ' One list is built so the same objects are both added to the model and then
                ' selected.
                Dim generatedObjects As New GeoObjectList(simplified.Replacements)
                ' The removals and the additions run inside one undo frame, so they undo as a
                ' single step.
                Using project.Undo.UndoFrame
                    Try
                        For Each geoObject As IGeoObject In sources
                            model.Remove(geoObject)
                        Next
                        model.Add(generatedObjects)
                    Catch
                        For Each geoObject As IGeoObject In simplified.Replacements
                            If Object.ReferenceEquals(geoObject.Owner, model) Then
                                model.Remove(geoObject)
                            End If
                        Next
                        For Each geoObject As IGeoObject In sources
                            If Not Object.ReferenceEquals(geoObject.Owner, model) Then
                                model.Add(geoObject)
                            End If
                        Next
                        Throw
                    End Try
                End Using
                ' currentSelectAction may be Nothing, in which case the selection is left
                ' unchanged.
                currentSelectAction?.SetSelectedObjects(generatedObjects)
                DirectCast(myFrame, FrameImpl).ActiveView.InvalidateAll()
            End Using
        Catch ex As Exception
            MessageBox.Show(Me,
                            DialogText.Get("2次元図形の単純化を適用できませんでした。") & vbCrLf & ex.Message,
                            DialogText.Get("図形の最適化"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    ' 解析ボタン共通ハンドラ
    Private Sub OpenAnalysis(dimension As Integer, kind As String)
        ' A project must be open. Windows are cached per dimension and kind, and a cached
        ' undisposed window is reshown and activated rather than recreated.
        If Not EnsureAnalysisLicense() OrElse
           DirectCast(myFrame, FrameImpl)?.Project Is Nothing Then Return
        Try
            ' "mesh" is stored under "elastic": dimension 2 with "mesh" gives "2:elastic", while
            ' dimension 3 with "truss" gives "3:truss".
            Dim key As String = $"{dimension}:{If(kind = "mesh", "elastic", kind)}"
            Dim window As Form = Nothing
            ' Disposed windows stay in the dictionary until a new window overwrites their key
            ' below.
            If analysisWindows.TryGetValue(key, window) AndAlso
               Not window.IsDisposed Then
                If Not window.Visible Then window.Show(Me)
                window.Activate()
                Return
            End If

            If kind = "beam" Then
                Dim beamWindow As New AnalysisBeamForm
                Try
                    ' Each Attach receives a lambda rather than a list, so the window can query
                    ' the current CAD selection whenever it needs it.
                    beamWindow.Attach(myFrame, Function() GetCurrentSelectedObjects(), dimension)
                Catch
                    beamWindow.Dispose()
                    Throw
                End Try
                window = beamWindow
            ElseIf {"beam", "truss", "frame"}.Contains(kind) Then
                Dim memberWindow As New AnalysisMembersForm
                Try
                    memberWindow.Attach(myFrame, dimension, kind, Function() GetCurrentSelectedObjects())
                Catch
                    memberWindow.Dispose()
                    Throw
                End Try
                window = memberWindow
            Else
                ' Mesh, stress and thermal kinds fall through to the general AnalysisForm.
                Dim analysisWindow As New AnalysisForm
                Try
                    analysisWindow.Attach(myFrame, dimension, kind, Function() GetCurrentSelectedObjects())
                Catch
                    analysisWindow.Dispose()
                    Throw
                End Try
                window = analysisWindow
            End If
            analysisWindows(key) = window
            RegisterAnalysisWindow(window)
            window.Show(Me)
        Catch ex As Exception
            MessageBox.Show(Me,
                            DialogText.Get("解析画面を開けませんでした。") & vbCrLf & ex.Message,
                            DialogText.Get("解析"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Resolved through DialogText on every read rather than cached.
    ''' </summary>
    Private Shared ReadOnly Property AutoSaveProgressTitle As String
        Get
            Return DialogText.Get("自動保存中")
        End Get
    End Property

    ''' <summary>
    ''' Placed under the user's Documents folder, with a separate subfolder name for test builds so
    ''' their auto-saves stay apart from regular ones.
    ''' </summary>
    Private Shared Function GetDefaultAutoSaveFolder() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            If(DeploymentSettings.Current.TestBuild, "CyneVia-InstallerTest", "CyneVia"),
            "自動保存")
    End Function

    ''' <summary>
    ''' Repeat calls are harmless: the timer and the settings hook are created only once, guarded by
    ''' the Nothing check and autoSaveSettingsHooked. It clears the shutdown flag, prepares the
    ''' folder and then arms the timer.
    ''' </summary>
    Private Sub InitializeAutoSaveSystem()
        If autoSaveTimer Is Nothing Then
            autoSaveTimer = New Timer
            AddHandler autoSaveTimer.Tick, AddressOf OnAutoSaveTimerTick
        End If
        If Not autoSaveSettingsHooked Then
            AddHandler RalveLin.Settings.GlobalSettings.SettingChangedEvent, AddressOf OnAutoSaveSettingChanged
            autoSaveSettingsHooked = True
        End If
        autoSaveShuttingDown = False
        ConfigureAutoSaveFolderProperty()
        EnsureAutoSaveFolderExists()
        ArmAutoSaveTimer(0)
    End Sub

    ''' <summary>
    ''' If the folder setting is missing or not a StringProperty, no context menu is attached.
    ''' </summary>
    Private Sub ConfigureAutoSaveFolderProperty()
        Dim folder As StringProperty = TryCast(RalveLin.Settings.GlobalSettings.GetValue("AutoSave.Folder"), StringProperty)
        folder?.SetContextMenu(AutoSaveFolderContextMenuId, Me)
    End Sub

    ''' <summary>
    ''' Returns False for other menu ids so other handlers can try them. Returns True whenever the
    ''' id matches, even if the user cancels the dialog.
    ''' </summary>
    Private Function ExecuteAutoSaveSettingsCommand(menuId As String) As Boolean
        If Not String.Equals(menuId, AutoSaveFolderBrowseCommandId, StringComparison.Ordinal) Then
            Return False
        End If
        Using dialog As New FolderBrowserDialog With {
            .Description = DialogText.Get("自動保存ファイルの保存先を選択してください"),
            .SelectedPath = GetAutoSaveFolder(),
            .ShowNewFolderButton = True
        }
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Dim folder As StringProperty = TryCast(RalveLin.Settings.GlobalSettings.GetValue("AutoSave.Folder"), StringProperty)
                If folder IsNot Nothing Then
                    folder.SetString(dialog.SelectedPath)
                    ' After storing the path, it creates the directory, refreshes the property
                    ' grid, persists the settings and re-arms the timer with the new folder.
                    Directory.CreateDirectory(dialog.SelectedPath)
                    PropertiesExplorer1?.Refresh()
                    RalveLin.Settings.SaveGlobalSettings()
                    ArmAutoSaveTimer(0)
                End If
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The browse command is always enabled; other ids return False and leave commandState
    ''' untouched.
    ''' </summary>
    Private Shared Function UpdateAutoSaveSettingsCommand(menuId As String, commandState As CommandState) As Boolean
        If Not String.Equals(menuId, AutoSaveFolderBrowseCommandId, StringComparison.Ordinal) Then
            Return False
        End If
        commandState.Enabled = True
        Return True
    End Function

    ''' <summary>
    ''' Reverses InitializeAutoSaveSystem. The shutdown flag is set first, and a second call does
    ''' nothing more because the timer is then Nothing and the hook flag False.
    ''' </summary>
    Private Sub ShutdownAutoSaveSystem()
        autoSaveShuttingDown = True
        If autoSaveTimer IsNot Nothing Then
            autoSaveTimer.Stop()
            RemoveHandler autoSaveTimer.Tick, AddressOf OnAutoSaveTimerTick
            autoSaveTimer.Dispose()
            autoSaveTimer = Nothing
        End If
        If autoSaveSettingsHooked Then
            RemoveHandler RalveLin.Settings.GlobalSettings.SettingChangedEvent, AddressOf OnAutoSaveSettingChanged
            autoSaveSettingsHooked = False
        End If
        ResetAutoSaveProjectTracking(Nothing)
        EndAutoSaveProgress()
    End Sub

    ''' <summary>
    ''' A project that is already modified starts at change revision 1 against snapshot 0, so it
    ''' counts as unsaved; a clean project or Nothing starts at 0 against 0.
    ''' </summary>
    Private Sub ResetAutoSaveProjectTracking(project As Project)
        autoSaveTrackedProject = project
        autoSaveChangeRevision = If(project IsNot Nothing AndAlso project.IsModified, 1L, 0L)
        autoSaveSnapshotRevision = 0
    End Sub

    ' IsModified の true→false 遷移だけでは、保存中に編集された変更が失われる。
    Private Sub RecordAutoSaveProjectModification(project As Project)
        ' Each edit bumps the change revision, and a completed save records the revision it
        ' captured. Example: a save captures revision 5 and an edit during the save makes it 6;
        ' afterwards the snapshot is 5 and 6 > 5 still triggers a save. At Long.MaxValue the
        ' counters restart at 1 versus 0, which still reports pending changes.
        If project Is Nothing Then Return
        If Not Object.ReferenceEquals(autoSaveTrackedProject, project) Then
            ResetAutoSaveProjectTracking(project)
        ElseIf autoSaveChangeRevision = Long.MaxValue Then
            autoSaveChangeRevision = 1
            autoSaveSnapshotRevision = 0
        Else
            autoSaveChangeRevision += 1
        End If
    End Sub

    Private Function HasAutoSaveChanges(project As Project) As Boolean
        ' A project that is not modified never counts, whatever the counters say; switching to
        ' another project resets tracking first.
        If project Is Nothing OrElse Not project.IsModified Then Return False
        If Not Object.ReferenceEquals(autoSaveTrackedProject, project) Then
            ResetAutoSaveProjectTracking(project)
        End If
        Return autoSaveChangeRevision > autoSaveSnapshotRevision
    End Function

    Private Shared Function HasAutoSaveElements(project As Project) As Boolean
        ' True as soon as any model holds at least one object; a project with no models, or only
        ' empty models, gives False.
        If project Is Nothing Then Return False
        For i As Integer = 0 To project.GetModelCount() - 1
            Dim model As Model = project.GetModel(i)
            If model IsNot Nothing AndAlso model.Count > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function ShouldCreateAutoSave(project As Project) As Boolean
        ' Both conditions must hold, so an empty but modified project is not auto-saved.
        Return HasAutoSaveChanges(project) AndAlso
               HasAutoSaveElements(project)
    End Function

    Private Sub RecordCompletedAutoSave(project As Project, savedRevision As Long)
        ' Only moves the snapshot forward and only for the tracked project, so a save finishing
        ' with an older revision, or for a project no longer tracked, is ignored.
        If Object.ReferenceEquals(autoSaveTrackedProject, project) AndAlso
           savedRevision > autoSaveSnapshotRevision Then
            autoSaveSnapshotRevision = savedRevision
        End If
    End Sub

    Private Sub OnAutoSaveSettingChanged(name As String, newValue As Object)
        ' The prefix match is ordinal and case-sensitive. A folder change also creates the
        ' directory, and any auto-save setting re-arms the timer.
        If String.IsNullOrEmpty(name) OrElse
           Not name.StartsWith("AutoSave.", StringComparison.Ordinal) Then
            Return
        End If
        If String.Equals(name, "AutoSave.Folder", StringComparison.Ordinal) Then
            EnsureAutoSaveFolderExists()
        End If
        ArmAutoSaveTimer(0)
    End Sub

    Private Function IsAutoSaveEnabled() As Boolean
        ' Auto-save is on when the setting is absent.
        Return RalveLin.Settings.GlobalSettings.GetBoolValue("AutoSave.Enabled", True)
    End Function

    Private Function GetAutoSaveIntervalMinutes() As Integer
        Dim minutes As Integer = RalveLin.Settings.GlobalSettings.GetIntValue("AutoSave.IntervalMinutes", 10)
        ' Clamped to 1–1440 minutes: a stored 0 becomes 1 and 2000 becomes 1440.
        Return Math.Max(1, Math.Min(1440, minutes))
    End Function

    Private Function GetAutoSaveFolder() As String
        ' A blank or whitespace value falls back to the default. The result is trimmed and
        ' environment variables are expanded, so "%USERPROFILE%\Saves" becomes a full path.
        Dim folder As String = RalveLin.Settings.GlobalSettings.GetStringValue("AutoSave.Folder", GetDefaultAutoSaveFolder())
        If String.IsNullOrWhiteSpace(folder) Then folder = GetDefaultAutoSaveFolder()
        Return Environment.ExpandEnvironmentVariables(folder.Trim())
    End Function

    Private Sub EnsureAutoSaveFolderExists()
        ' A failure to create the folder is only traced and never thrown, so startup and settings
        ' changes continue.
        Try
            Directory.CreateDirectory(GetAutoSaveFolder())
        Catch ex As Exception
            Trace.WriteLine("[IxviTo AutoSave] 保存先を作成できません: " & ex.Message)
        End Try
    End Sub

End Class
