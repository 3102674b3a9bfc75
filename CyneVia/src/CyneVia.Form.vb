' Partial main form for the CAD application, holding the add-in customization dialog, combo-box
' wrappers for colour, line width and line pattern attributes, an asynchronous solid interference
' check, and the Load handler. Load builds MdGlobal.myFrame, the project and the model view, and
' most other members rely on that shared frame. Load then restores window bounds and the splitter
' from the ini file in G_INIFILE, builds the menus, and refreshes the licence. The interference
' check reads the current selection, runs the geometry work on a background task, and writes
' results back into the active model under one undo frame. The interferenceCheckRunning flag stops
' overlapping runs.
Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.UserInterface.ICommandHandler, RalveLin.IHoleEditorHost

    ''' <summary>
    ''' Returns exactly what GetCurrentSelectedObjects gives, with no filtering or copying.
    ''' </summary>
    Private Function GetSelectedObject() As RalveLin.GeoObject.GeoObjectList

        Return GetCurrentSelectedObjects()

    End Function

    ''' <summary>
    ''' Builds the dialog text one line at a time: the search directories one per line, a blank
    ''' separator, one line per add-in status, a fallback line when there are no statuses, then the
    ''' session id and the restart and licence notes.
    ''' </summary>
    Private Sub ShowCustomizationInfo()
        Dim parts As New List(Of String) From {
            CustomText("DLLフォルダー:", "Add-in folders:"),
            String.Join(Environment.NewLine, Automation.AddinCatalog.SearchDirectories),
            ""
        }
        For Each status In customizationCatalog.Statuses
            ' A status with an error shows as "Name : State / message", and one without an error
            ' shows as "Name : State".
            parts.Add($"{status.Name} : {status.State}{If(status.Error Is Nothing, "", " / " & status.Error)}")
        Next
        If customizationCatalog.Statuses.Count = 0 Then
            parts.Add(CustomText("DLL拡張はまだ登録されていません。", "No add-ins are installed."))
        End If
        parts.Add("")
        ' Session is dereferenced directly, so a Nothing session makes this throw before the
        ' dialog appears.
        parts.Add($"MCP session: {customizationServer.Session.Id}")
        parts.Add(CustomText(
            "DLLの追加・更新後は本体を再起動してください。",
            "Restart CAD after adding or updating a DLL."))
        parts.Add(CustomText(
            "Free版: 付属APIサンプルのみ。独自DLL・変更版サンプルはSTD/Proが必要です。MCPはFreeでも利用でき、板金・解析の制限はAPIにも適用されます。",
            "Free: bundled API sample only. Custom or modified add-ins require STD/Pro. MCP is available in Free; sheet-metal and analysis license restrictions also apply to APIs."))

        MessageBox.Show(Me,
            String.Join(Environment.NewLine, parts),
            CustomText("カスタマイズ", "Customization"))
    End Sub

    Private Sub OpenCustomizationFolder()
        Try
            ' CreateDirectory does nothing when the folder already exists, so the shell always
            ' gets a folder that exists.
            IO.Directory.CreateDirectory(Api.LocalProtocol.AddinsDirectory)
            ' UseShellExecute is needed so the shell opens the folder path instead of trying to
            ' run it as a program; any failure is shown as a message and is not rethrown.
            Process.Start(New ProcessStartInfo(Api.LocalProtocol.AddinsDirectory) With {
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Combo-box entry for a colour; ToString returns DisplayName, so the combo shows that text.
    ''' </summary>
    Private Class ColorComboItem

        Public Sub New(colorDef As RalveLin.Attribute.ColorDef)
            Me.ColorDef = colorDef
        End Sub

        Public ReadOnly Property ColorDef As RalveLin.Attribute.ColorDef

        ''' <summary>
        ''' A Nothing colour and a ByBlock colour both map to 0, and ByLayer maps to 256. Only
        ''' explicit colours go through name parsing.
        ''' </summary>
        Public ReadOnly Property ColorNumber As Integer
            Get
                If ColorDef Is Nothing Then Return 0
                If ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.FromLayer Then
                    Return 256
                End If
                If ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromParent Then
                    Return 0
                End If
                Return GetColorNumber(ColorDef.Name, ColorDef.Color)
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                If ColorDef Is Nothing Then Return ""
                If ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.FromLayer Then Return "ByLayer"
                If ColorDef.Source = RalveLin.Attribute.ColorDef.ColorSource.fromParent Then
                    Return "ByBlock"
                End If
                ' An explicit colour with number 5 and RGB (255,0,0) shows as "5 : [255,0,0]".
                Dim number As Integer = Me.ColorNumber
                Dim color = ColorDef.Color
                Return number.ToString & " : [" & color.R.ToString & "," & color.G.ToString & "," & color.B.ToString & "]"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

        ''' <summary>
        ''' Takes the leading integer of the name. For example, "  12 : red" gives 12 and "7+foo"
        ''' gives 7. A ':' anywhere takes priority over '+', so "3+4:x" parses "3+4", which fails. A
        ''' separator at index 0, as in ":3", makes the whole string the parse target.
        ''' </summary>
        Private Shared Function GetColorNumber(name As String, color As Drawing.Color) As Integer
            Dim parsedNumber As Integer = 0
            If Not String.IsNullOrWhiteSpace(name) Then
                Dim trimmed = name.Trim()
                Dim separatorIndex = trimmed.IndexOf(":"c)
                If separatorIndex < 0 Then separatorIndex = trimmed.IndexOf("+"c)
                Dim colorNumberText = If(separatorIndex > 0, trimmed.Substring(0, separatorIndex), trimmed).Trim()
                ' On a failed parse TryParse sets parsedNumber to 0, and that 0 goes on to
                ' GetStableIxroVelNumber together with the colour.
                Integer.TryParse(colorNumberText, parsedNumber)
            End If
            Return GetStableIxroVelNumber(parsedNumber, color)
        End Function
    End Class

    Private Class LineWidthComboItem

        Public Sub New(lineWidth As RalveLin.Attribute.LineWidth)
            Me.LineWidth = lineWidth
        End Sub

        Public ReadOnly Property LineWidth As RalveLin.Attribute.LineWidth

        ''' <summary>
        ''' Unlike ColorComboItem, a Nothing width means ByBlock here. ByLayer is tested before the
        ''' default-width check, and non-positive widths show their name with "(0mm)". Other widths
        ''' use invariant formatting with up to three decimals, so 0.25 gives "0.25mm" and 1.0 gives
        ''' "1mm".
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If LineWidth Is Nothing Then Return "ByBlock"
                If RalveLin.Attribute.LineWidth.IsByLayer(LineWidth) Then Return "ByLayer"
                If IsDefaultLineWidth(LineWidth) Then Return "規定値"
                If LineWidth.Width <= 0 Then Return LineWidth.Name & " (0mm)"
                Return LineWidth.Width.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "mm"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    Private Class LinePatternComboItem

        Public Sub New(linePattern As RalveLin.Attribute.LinePattern)
            Me.LinePattern = linePattern
        End Sub

        Public ReadOnly Property LinePattern As RalveLin.Attribute.LinePattern

        Public ReadOnly Property DisplayName As String
            Get
                If LinePattern Is Nothing Then Return "ByBlock"
                If RalveLin.Attribute.LinePattern.IsByLayer(LinePattern) Then Return "ByLayer"
                ' "Thin" and "細線" are matched in any letter case and both display as "実線". Every
                ' other pattern shows its own name unchanged.
                If String.Equals(LinePattern.Name, "Thin", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(LinePattern.Name, "細線", StringComparison.OrdinalIgnoreCase) Then
                    Return "実線"
                End If
                Return LinePattern.Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>
    ''' Collects distinct selected solids and clones them on the UI thread. It runs
    ''' CheckInterferences on the clones in a background task. Back on the UI thread it tags, layers
    ''' and colours the results, swaps them for earlier tagged results in one undo frame, and
    ''' reports the counts.
    ''' </summary>
    Private Async Sub RunInterferenceCheckAsync()
        ' The flag is set before the Await and cleared in Finally, so a second request during a
        ' run returns at once. The early returns before the flag is set leave it untouched.
        If interferenceCheckRunning Then Return

        If MdGlobal.myFrame Is Nothing OrElse DirectCast(MdGlobal.myFrame, RalveLin.FrameImpl).Project Is Nothing Then
            Return
        End If

        Dim selected As RalveLin.GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        Dim checkedSolids As New List(Of RalveLin.GeoObject.Solid)
        Dim usedSolids As New HashSet(Of RalveLin.GeoObject.Solid)
        If selected IsNot Nothing Then
            For i As Integer = 0 To selected.Count - 1
                Dim selectedSolid = TryCast(selected(i), RalveLin.GeoObject.Solid)
                ' HashSet.Add returns False for a repeat, so each solid counts once. A selection
                ' of [A, A, line] yields one solid and leads to the "select two or more" message.
                If selectedSolid IsNot Nothing AndAlso usedSolids.Add(selectedSolid) Then
                    checkedSolids.Add(selectedSolid)
                End If
            Next
        End If

        If checkedSolids.Count < 2 Then
            MdGlobal.myFrame.UIService.ShowMessageBox(RalveLin.UserInterface.DialogText.Get("干渉チェックするソリッドを2個以上選択してください。"),
                                          RalveLin.UserInterface.DialogText.Get("干渉チェック"),
                                          RalveLin.Substitutes.MessageBoxButtons.OK)
            Return
        End If

        ' If any clone fails or is not a Solid, the whole check stops with a message, before the
        ' flag or the progress bar are touched.
        Dim clones As New List(Of RalveLin.GeoObject.Solid)(checkedSolids.Count)
        Try
            For Each solid As RalveLin.GeoObject.Solid In checkedSolids
                Dim clone As RalveLin.GeoObject.Solid = TryCast(solid.Clone(), RalveLin.GeoObject.Solid)
                If clone Is Nothing Then
                    Throw New InvalidOperationException(RalveLin.UserInterface.DialogText.Get("ソリッドを複製できませんでした。"))
                End If
                clones.Add(clone)
            Next
        Catch ex As Exception
            MdGlobal.myFrame.UIService.ShowMessageBox(ex.Message, RalveLin.UserInterface.DialogText.Get("干渉チェック"), RalveLin.Substitutes.MessageBoxButtons.OK)
            Return
        End Try

        Dim project = DirectCast(MdGlobal.myFrame, RalveLin.FrameImpl).Project
        Dim model = project.GetActiveModel()
        If model Is Nothing Then Return
        ' Values are trimmed before the blank test, so a setting of only spaces also falls back to
        ' "干渉チェック". With the defaults, interference and contact results share one layer.
        Dim interferenceLayerName = RalveLin.Settings.GlobalSettings.GetStringValue("InterferenceCheck.InterferenceLayer", "干渉チェック").Trim()
        Dim contactLayerName = RalveLin.Settings.GlobalSettings.GetStringValue("InterferenceCheck.ContactLayer", "干渉チェック").Trim()
        If String.IsNullOrWhiteSpace(interferenceLayerName) Then interferenceLayerName = "干渉チェック"
        If String.IsNullOrWhiteSpace(contactLayerName) Then contactLayerName = "干渉チェック"

        ' Clears the selection when a select action exists; the null-conditional skips this when
        ' there is none.
        currentSelectAction?.SetSelectedObjects(New RalveLin.GeoObject.GeoObjectList())

        interferenceCheckRunning = True
        MdGlobal.myFrame.UIService.ShowProgressBar(True, 0, RalveLin.UserInterface.DialogText.Get("干渉チェック"))
        Dim resultFrame As IDisposable = Nothing
        Try
            ' The background task gets only the clones. Awaiting from this UI-thread Async Sub
            ' resumes on the UI thread, so all model edits below run there.
            Dim result = Await Task.Run(Function()
                                            Return RalveLin.GeoObject.Solid.CheckInterferences(clones)
                                        End Function)

            ' The user may close or replace the project during the run. If the frame is gone or
            ' the project reference has changed, the results are dropped without touching the
            ' model.
            If MdGlobal.myFrame Is Nothing OrElse Not ReferenceEquals(DirectCast(MdGlobal.myFrame, RalveLin.FrameImpl).Project, project) OrElse model Is Nothing Then
                Return
            End If

            ' The layers and colours a first run adds go into the run's undo step.
            resultFrame = project.Undo.UndoFrame
            Dim interferenceLayer = project.LayerList.CreateOrFind(interferenceLayerName)
            Dim contactLayer = project.LayerList.CreateOrFind(contactLayerName)
            Dim interferenceColor = GetInterferenceCheckSettingColor("InterferenceCheck.InterferenceColor", Drawing.Color.Red)
            Dim contactColor = GetInterferenceCheckSettingColor("InterferenceCheck.ContactColor", Drawing.Color.Yellow)
            Dim interferenceColorDef = ResolveInterferenceCheckColor(interferenceColor, "1", "干渉チェック-干渉")
            Dim contactColorDef = ResolveInterferenceCheckColor(contactColor, "2", "干渉チェック-接触")
            Dim resultObjects As New RalveLin.GeoObject.GeoObjectList()
            For Each solid As RalveLin.GeoObject.Solid In result.InterferenceSolids
                ' This tag is what the scan below looks for, so the next run can find and remove
                ' this run's output.
                DirectCast(solid, RalveLin.GeoObject.IGeoObjectImpl).UserData(InterferenceCheckResultKey) = True
                solid.Layer = interferenceLayer
                solid.ColorDef = interferenceColorDef
                resultObjects.Add(solid)
            Next
            For Each face As RalveLin.GeoObject.Face In result.ContactFaces
                DirectCast(face, RalveLin.GeoObject.IGeoObjectImpl).UserData(InterferenceCheckResultKey) = True
                DirectCast(face, RalveLin.GeoObject.IGeoObjectImpl).Layer = contactLayer
                face.ColorDef = contactColorDef
                resultObjects.Add(face)
            Next

            ' Collects earlier tagged results in the active model, but keeps any that were chosen
            ' as inputs this time. For example, a previous interference solid selected for
            ' checking is not removed.
            Dim previousResults As New RalveLin.GeoObject.GeoObjectList()
            Dim modelCount = model.Count
            For i As Integer = 0 To modelCount - 1
                Dim item = model(i)
                If item IsNot Nothing AndAlso
                        Not checkedSolids.Any(Function(solid) ReferenceEquals(solid, item)) AndAlso
                        Equals(item.UserData.GetData(InterferenceCheckResultKey), True) Then
                    previousResults.Add(item)
                End If
            Next
            Dim removedPreviousResultCount = previousResults.Count

            ' The removal and the addition share one inner undo frame. When there is nothing to
            ' add or remove, no undo frame is opened and no redraw is requested.
            If resultObjects.Count > 0 OrElse removedPreviousResultCount > 0 Then
                Using project.Undo.UndoFrame
                    If removedPreviousResultCount > 0 Then model.Remove(previousResults)
                    If resultObjects.Count > 0 Then model.Add(resultObjects)
                End Using
                InvalidateAfterSelectedAttributeChange()
            End If
            resultFrame.Dispose()
            ' Two found solids, no contact faces and one failed pair give the lines "交差ソリッド: 2 件",
            ' "接触面: 0 件" and "判定失敗: 1 組".
            Dim message As String = RalveLin.UserInterface.DialogText.Get("交差ソリッド: ") &
                result.InterferenceSolids.Length.ToString() &
                RalveLin.UserInterface.DialogText.Get(" 件") & Environment.NewLine &
                RalveLin.UserInterface.DialogText.Get("接触面: ") &
                result.ContactFaces.Length.ToString() & RalveLin.UserInterface.DialogText.Get(" 件")
            If removedPreviousResultCount > 0 Then
                message &= Environment.NewLine & RalveLin.UserInterface.DialogText.Get("前回結果を削除: ") &
                    removedPreviousResultCount.ToString() & RalveLin.UserInterface.DialogText.Get(" 件")
            End If
            If result.FailedPairCount > 0 Then
                message &= Environment.NewLine & RalveLin.UserInterface.DialogText.Get("判定失敗: ") &
                    result.FailedPairCount.ToString() & RalveLin.UserInterface.DialogText.Get(" 組")
            End If
            ' The "nothing found" line appears only when nothing was added and no pair failed.
            ' Removing earlier results does not suppress it.
            If resultObjects.Count = 0 AndAlso result.FailedPairCount = 0 Then
                message &= Environment.NewLine & RalveLin.UserInterface.DialogText.Get("干渉または面接触は見つかりませんでした。")
            End If
            MdGlobal.myFrame.UIService.ShowMessageBox(message, RalveLin.UserInterface.DialogText.Get("干渉チェック"), RalveLin.Substitutes.MessageBoxButtons.OK)
        Catch ex As Exception
            ' The error is shown only while the frame still exists, because the form may be
            ' closing.
            If MdGlobal.myFrame IsNot Nothing Then
                MdGlobal.myFrame.UIService.ShowMessageBox(
                    RalveLin.UserInterface.DialogText.Get("干渉チェックを完了できませんでした。") & Environment.NewLine & ex.Message,
                    RalveLin.UserInterface.DialogText.Get("干渉チェック"),
                    RalveLin.Substitutes.MessageBoxButtons.OK)
            End If
        Finally
            ' Runs on every path, including the early Return after the Await, so the flag is
            ' always cleared and the progress bar is always hidden.
            resultFrame?.Dispose()
            interferenceCheckRunning = False
            If MdGlobal.myFrame IsNot Nothing Then MdGlobal.myFrame.UIService.ShowProgressBar(False, 0, Nothing)
        End Try
    End Sub

    Private Async Sub fmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form stays hidden while it is built, and is made visible near the end only outside
        ' preview mode.
        Me.Visible = False
        Me.TransparencyKey = Drawing.Color.Empty

        Me.UpdateDocumentTitle()

        ' 図面画面の設定
        Me.DrawPanel.Dock = DockStyle.Fill
        Me.FIlePanel.Visible = False
        Me.FIlePanel.Dock = DockStyle.Fill

        ' 既存の詳細設定項目は初期化時に非表示化する。
        Me.HideUnwantedPropertyEntries()

        ' CadFrameを作成してグローバル変数に設定
        Try
            ' Everything in this Try depends on the frame created here. An exception skips the
            ' rest of the block, including view setup. It is traced in preview mode or shown
            ' otherwise, and loading then continues.
            MdGlobal.myFrame = New RalveLin.Forms.CadFrame(Me.PropertiesExplorer1, Me.CadCanvas1, Me)
            MdGlobal.myFrame.ProgressAction = AddressOf Me.ShowStatusProgress
            Me.HookFrameDocumentEvents()

            projectB = RalveLin.Project.CreateSimpleProject()
            ' Selects the first model of the new project as the active one.
            projectB.SetActiveModel(0)

            ' FrameのProjectプロパティを設定（重要）
            DirectCast(myFrame, RalveLin.FrameImpl).Project = projectB
            Me.UpdateDocumentTitle()

            '基本色はBlack
            Me.EnsureDefaultColorBlack()

            '基本線種は実線
            Me.RefreshLinePatternCombo()
            Me.RefreshLineWidthCombo()
            Me.RefreshColorCombo()

            ' CadCanvasにFrameを設定して描画を有効化
            Me.CadCanvas1.Frame = myFrame

            Me.PropertiesExplorer1.Frame = myFrame
            Me.CadCanvas1.TabStop = True
            Me.InitializeModelViewportHost()

            ' The guard installs only one filter even if Load runs again. The lambdas read the
            ' form and its focus state again on each key event.
            If deleteKeyMessageFilter Is Nothing Then
                deleteKeyMessageFilter = New RalveLin.Forms.CadKeyMessageFilter(
                    Function() Me,
                    Function() Me.ContainsFocus OrElse Form.ActiveForm Is Me,
                    myFrame,
                    Me.PropertiesExplorer1)
                deleteKeyMessageFilter.Install()
            End If
            Me.HookSelectObjectChanged()

            'handleColorを緑に変更
            Dim handleColorSetting As RalveLin.ColorSetting = TryCast(RalveLin.Settings.GlobalSettings.GetValue("Select.HandleColor"), RalveLin.ColorSetting)
            ' TryCast gives Nothing when the setting is missing or of another type, so the
            ' override is then skipped.
            If handleColorSetting IsNot Nothing Then
                handleColorSetting.Color = Color.Lime
            End If

            '描画feedback色を黄色に設定
            Dim feedbackColorSetting As RalveLin.ColorSetting = TryCast(RalveLin.Settings.GlobalSettings.GetValue("Colors.Feedback"), RalveLin.ColorSetting)
            If feedbackColorSetting IsNot Nothing Then
                feedbackColorSetting.Color = Color.Yellow
            End If

            modelViewB = GetFrameModelView()
            ' View setup, drag enabling and the full-extent zoom all run only when a model view
            ' was found.
            If modelViewB IsNot Nothing Then
                DirectCast(myFrame, RalveLin.FrameImpl).ActiveView = modelViewB
                Me.SetupModelView(modelViewB)
                Me.EnableViewDrag()

                ' 全体表示
                DirectCast(myFrame, RalveLin.FrameImpl).ActiveView.ZoomTotal(1.1)
            End If

        Catch ex As Exception
            If Me.startupPreviewMode Then
                Trace.WriteLine("[IxviTo Preview] 初期化エラー: " & ex.ToString())
            Else
                MessageBox.Show(RalveLin.UserInterface.DialogText.Get("初期化エラー: ") & ex.Message)
            End If
        End Try

        '自動保存の設定
        If Not Me.startupPreviewMode Then
            Me.InitializeAutoSaveSystem()
        End If

        ' エフエムメニュー用　追加ボタン設定
        Call Me.MENU_LOAD()
        Call Me.MENU_LOAD2()
        Call Me.MENU_LOAD3()
        Call Me.MENU_LOAD4()
        Call Me.MENU_LOAD5()
        Call Me.TAB2_MENU_LOAD()
        Call Me.TAB2_MENU_LOAD2()
        Call Me.TAB2_MENU_LOAD3()
        Call Me.TAB2_MENU_LOAD4()
        Call Me.TAB3_MENU_LOAD()
        Call Me.TAB3_MENU_LOAD2()
        Call Me.InitializeAnalysisRibbon()
        Call Me.InitializeSheetMetalRibbon()
        Me.InitializeKeyboardShortcuts()

        ' スナップボタンの状態を更新（デフォルトON）
        Me.UpdateSnapButtonStates()

        ' Z軸Up関連コントロールの状態を更新
        Me.UpdateZAxisUpButton()

        ' Undo/Redo ボタンと状態表示の実刷新を開始
        Me.UpdateUndoRedoButtonEnabled()
        Me.UpdateEditButtonEnabled()
        ' The Idle handler keeps the undo/redo buttons current after the first refresh above.
        AddHandler Application.Idle, AddressOf Me.OnApplicationIdleUpdateUndoRedo
        Me.HookFrameStatusEvents()
        Me.UpdateStatusPrompt(Nothing)

        Dim iniClass As CsIniCreate = New CsIniCreate()

        Dim scrBounds As Rectangle
        Dim nTop As Integer
        Dim nLeft As Integer
        Dim nWidth As Integer
        Dim nHeight As Integer
        'そのディレクトリにiniファイルが存在するのかを調べる

        'iniファイルが存在しない場合

        'iniファイルを作成する
        If iniClass.CHECK_INIFILE = False Then iniClass.CREATE_INI()
        'iniファイルのパスを取得する
        G_INIFILE = iniClass.INIFILE

        scrBounds = My.Computer.Screen.Bounds
        nTop = cIniFile.GetINIInt("SYSTEM", "TOP", G_INIFILE, 0)
        nLeft = cIniFile.GetINIInt("SYSTEM", "LEFT", G_INIFILE, 0)

        ' A saved position past the primary screen's size resets to 0, while negative values are
        ' kept. For example, TOP=5000 on a 1080-pixel-high screen becomes 0.
        If nTop > scrBounds.Height Then nTop = 0
        If nLeft > scrBounds.Width Then nLeft = 0

        nWidth = cIniFile.GetINIInt("SYSTEM", "WIDTH", G_INIFILE, 800)
        nHeight = cIniFile.GetINIInt("SYSTEM", "HEIGHT", G_INIFILE, 600)

        ' The ini size, position and maximized MODE=1 are applied only when
        ' ApplyDocumentStartupBounds returns False.
        If Not Me.ApplyDocumentStartupBounds(Environment.GetCommandLineArgs()) Then
            Me.Top = nTop
            Me.Left = nLeft
            Me.Width = nWidth
            Me.Height = nHeight

            ' 復帰ウィンドウ状態
            If cIniFile.GetINIInt("SYSTEM", "MODE", G_INIFILE, 0) = 1 Then
                Me.WindowState = FormWindowState.Maximized
            End If
        End If

        Try
            'スプリッター制御

            ' スプリッター関連
            Dim proWidthStr As Double = cIniFile.GetINIString("SYSTEM", "PROWIDTH", G_INIFILE, "0.15")
            Dim panel1Width As Integer = CInt(Me.Width * proWidthStr)
            Dim splitterDistanceBefore As Integer = Me.SplitContainer1.Width - panel1Width
            Me.SplitContainer1.SplitterDistance = splitterDistanceBefore

        Catch ex As Exception

        End Try
        Me.HookWorkPlaneVisibilityChanged()
        Me.SyncWorkPlaneButton()
        Me.SyncUcsCommandButtons()

        Me.InitializePerspectiveToggleButton()

        Call Me.SetLayer_Now()
        ' The synchronous check sets CurrentLicense before the Await. The refreshed result then
        ' replaces it, and the code below runs on the UI thread after that.
        CurrentLicense = _licManager.CheckCurrentLicense()
        Dim updatedLicense = Await _licManager.CheckAndRefreshLicenseAsync()
        CurrentLicense = updatedLicense
        Me.ConfigureExportLicensePolicy()
        Me.RefreshLicenseState(Not Me.startupPreviewMode)
        ' The form becomes visible only after the licence state is applied, and only outside
        ' preview mode.
        If Not Me.startupPreviewMode Then Me.Visible = True
        G_LOAD_VIEW = True
        Me.ShowFileScreen()
        ' Process generated-document startup arguments after a message-loop turn
        ' so the first Paint/Resize 画面描画 reaches the canvas before the model is populated.
        Me.BeginInvoke(New Action(AddressOf Me.ProcessStartupDocumentRequest))
    End Sub

End Class
