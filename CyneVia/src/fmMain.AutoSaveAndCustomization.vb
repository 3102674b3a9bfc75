' Handles timed autosave of the open drawing and the host side of the add-in customization system
' for the main form. The timer is armed with a configured or retry interval. An autosave may start
' only when the form is idle and the status progress area is unclaimed. The snapshot bytes are
' then written to a temporary file, and progress is marshalled back to the UI thread.
' Customization builds an API service, loads the add-in catalog, starts a local server and adds
' ribbon tabs. The shared lists customizationTabs, customizationButtons and customizationImages
' record what ShutdownCustomization must later remove or dispose.
Imports System.Runtime.InteropServices
Imports RalveLin
Imports RalveLin.UserInterface

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.UserInterface.ICommandHandler
    Implements IHoleEditorHost

    ''' <summary>
    ''' Stopping first means every call restarts the countdown from zero. A positive retry delay
    ''' replaces the configured interval for this one arming only.
    ''' </summary>
    Private Sub ArmAutoSaveTimer(Optional retryDelayMilliseconds As Integer = 0)
        If autoSaveTimer Is Nothing OrElse autoSaveShuttingDown Then
            Return
        End If

        autoSaveTimer.Stop()
        If Not IsAutoSaveEnabled() Then
            Return
        End If

        Dim intervalMilliseconds As Long
        If retryDelayMilliseconds > 0 Then
            intervalMilliseconds = retryDelayMilliseconds
        Else
            ' The arithmetic is done in Long so large minute settings cannot overflow Integer. For
            ' example, 5 minutes gives 5 * 60 * 1000 = 300000 ms.
            intervalMilliseconds = GetAutoSaveIntervalMinutes() * 60L * 1000L
        End If
        ' Timer.Interval is an Integer, so the value is clamped to the range 1000 to
        ' Integer.MaxValue. A retry of 200 ms or a zero-minute setting becomes 1000 ms.
        autoSaveTimer.Interval = CInt(Math.Max(1000L, Math.Min(CLng(Integer.MaxValue), intervalMilliseconds)))
        autoSaveTimer.Start()
    End Sub

    ''' <summary>
    ''' Autosave is refused while a mouse button is held, while any action other than plain
    ''' selection is active, and during an interference check. It is also refused while the status
    ''' progress text is non-blank, which means another operation owns the progress bar.
    ''' </summary>
    Private Function CanStartAutoSave() As Boolean
        Return Not autoSaveShuttingDown _
            AndAlso myFrame IsNot Nothing _
            AndAlso myFrame.Project IsNot Nothing _
            AndAlso MouseButtons = Windows.Forms.MouseButtons.None _
            AndAlso (myFrame.ActiveAction Is Nothing OrElse TypeOf myFrame.ActiveAction Is RalveLin.Actions.SelectObjectsAction) _
            AndAlso Not interferenceCheckRunning _
            AndAlso (PROG_XT Is Nothing OrElse String.IsNullOrWhiteSpace(PROG_XT.Text))
    End Function

    ''' <summary>
    ''' This claims the shared status progress area for autosave at 0 percent. A False result means
    ''' the caller must not start, because the area is disposed or already showing another
    ''' operation's text.
    ''' </summary>
    Private Function TryBeginAutoSaveProgress() As Boolean
        If IsDisposed OrElse Disposing OrElse PROG_XT Is Nothing Then
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(PROG_XT.Text) Then
            Return False
        End If

        ShowStatusProgress(True, 0, AutoSaveProgressTitle)
        Return True
    End Function

    Private Sub ReportAutoSaveProgress(percent As Integer)
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' The writer may report from a background thread, so the call re-posts itself to the UI
        ' thread. InvalidOperationException, raised when the window handle is unavailable, is
        ' swallowed so late reports are simply dropped.
        If InvokeRequired Then
            Try
                BeginInvoke(New Action(Of Integer)(AddressOf ReportAutoSaveProgress), percent)
            Catch ex As InvalidOperationException
            End Try
            Return
        End If

        ' The bar is updated only while it still shows the autosave title, so another operation's
        ' progress is never overwritten. The percentage is clamped to 1 through 100.
        If PROG_XT IsNot Nothing AndAlso String.Equals(PROG_XT.Text, AutoSaveProgressTitle, StringComparison.Ordinal) Then
            ShowStatusProgress(True, Math.Max(1, Math.Min(100, percent)), AutoSaveProgressTitle)
        End If
    End Sub

    Private Sub EndAutoSaveProgress()
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' The same marshalling as ReportAutoSaveProgress applies. The bar is cleared only if
        ' autosave still owns it.
        If InvokeRequired Then
            Try
                BeginInvoke(New Action(AddressOf EndAutoSaveProgress))
            Catch ex As InvalidOperationException
            End Try
            Return
        End If

        If PROG_XT IsNot Nothing AndAlso String.Equals(PROG_XT.Text, AutoSaveProgressTitle, StringComparison.Ordinal) Then
            ShowStatusProgress(False, 0, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' This is Shared and touches no form state, so it can run off the UI thread. The data goes to
    ''' a uniquely named temporary file, which is then moved to the final name, so a partly written
    ''' file never appears under a .jdc autosave name.
    ''' </summary>
    Private Shared Sub WriteAutoSaveSnapshot(snapshot As Byte(), folder As String, sourceFileName As String, timestamp As Date, reportProgress As Action(Of Integer))
        If snapshot Is Nothing OrElse snapshot.Length = 0 Then
            Throw New IO.InvalidDataException(DialogText.Get("自動保存用スナップショットが空です。"))
        End If

        IO.Directory.CreateDirectory(folder)
        Dim finalPath = GetUniqueAutoSavePath(folder, sourceFileName, timestamp)
        ' The temporary name is the final file name with a leading dot and a random 32-hex GUID,
        ' for example ".Plan_<stamp>.jdc.<guid>.tmp". Two concurrent writers therefore never share
        ' a temporary file.
        Dim temporaryPath = IO.Path.Combine(folder, "." & IO.Path.GetFileName(finalPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")

        Try
            ' CreateNew throws if the file already exists, and FileShare.None keeps other
            ' processes out while it is being written.
            Using stream = New IO.FileStream(temporaryPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, AutoSaveBufferSize, IO.FileOptions.SequentialScan)
                Dim offset = 0
                Do While offset < snapshot.Length
                    Dim count = Math.Min(AutoSaveBufferSize, snapshot.Length - offset)
                    stream.Write(snapshot, offset, count)
                    offset += count
                    ' Progress is mapped onto 5 through 99. Half the bytes written gives 5 +
                    ' floor(94 * 0.5) = 52, and the last chunk gives 99. 100 is reserved for after
                    ' the move succeeds.
                    Dim percent = 5 + CInt(Math.Floor(94.0 * offset / snapshot.Length))
                    If reportProgress IsNot Nothing Then
                        reportProgress(Math.Min(99, percent))
                    End If
                Loop
                ' Flushing through to disk before the move keeps the renamed file complete if the
                ' system stops right after the move.
                stream.Flush(True)
            End Using

            ' File.Move throws if finalPath was created after GetUniqueAutoSavePath checked it.
            ' The exception propagates after the Finally block removes the temporary file.
            IO.File.Move(temporaryPath, finalPath)
            If reportProgress IsNot Nothing Then
                reportProgress(100)
            End If
            Trace.WriteLine("[IxviTo AutoSave] " & finalPath)
        Finally
            ' The temporary file still exists only when writing or moving failed. Delete errors
            ' are ignored so they cannot replace the original exception.
            If IO.File.Exists(temporaryPath) Then
                Try
                    IO.File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Paths follow the pattern base_yyyyMMdd_HHmmss.jdc. Two saves in the same second get "_2",
    ''' then "_3", and so on, with the first free name returned.
    ''' </summary>
    Private Shared Function GetUniqueAutoSavePath(folder As String, sourceFileName As String, timestamp As Date) As String
        Dim baseName = GetAutoSaveBaseName(sourceFileName)
        Dim stamp = timestamp.ToString("yyyyMMdd_HHmmss")
        Dim path = IO.Path.Combine(folder, baseName & "_" & stamp & ".jdc")
        Dim suffix = 2
        Do While IO.File.Exists(path)
            path = IO.Path.Combine(folder, baseName & "_" & stamp & "_" & suffix.ToString() & ".jdc")
            suffix += 1
        Loop
        Return path
    End Function

    ''' <summary>
    ''' Both a trailing extension and a trailing .jdc are stripped. For example, "a.jdc.bak" becomes
    ''' "a.jdc" and then "a". A blank result falls back to a fixed default name.
    ''' </summary>
    Private Shared Function GetAutoSaveBaseName(sourceFileName As String) As String
        Dim baseName As String
        If String.IsNullOrWhiteSpace(sourceFileName) Then
            baseName = "新規図面"
        Else
            baseName = IO.Path.GetFileNameWithoutExtension(sourceFileName)
            If baseName.EndsWith(".jdc", StringComparison.OrdinalIgnoreCase) Then
                baseName = IO.Path.GetFileNameWithoutExtension(baseName)
            End If
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "新規図面"
            End If
        End If

        ' Characters Windows forbids in file names become underscores. Surrounding spaces and
        ' trailing dots are then trimmed, because a name ending in a dot is not usable as a file
        ' name. A name emptied by this falls back to the default.
        For Each invalid In IO.Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(invalid, "_"c)
        Next
        baseName = baseName.Trim().TrimEnd("."c)
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "新規図面"
        End If
        Return baseName
    End Function

    ''' <summary>
    ''' The Japanese text is returned only when the current UI culture's two-letter language code is
    ''' "ja". Every other culture gets the English text.
    ''' </summary>
    Private Shared Function CustomText(ja As String, en As String) As String
        Return If(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "ja", ja, en)
    End Function

    ''' <summary>
    ''' The guard skips preview mode, an already created API service, or a missing frame. This makes
    ''' repeated calls do nothing once customization has started.
    ''' </summary>
    Private Sub InitializeCustomization()
        If startupPreviewMode OrElse customizationApi IsNot Nothing OrElse myFrame Is Nothing Then
            Return
        End If
        Try
            ' The service receives delegates rather than values, so it always reads the current
            ' frame, session flag and enabled state when it needs them.
            customizationApi = New Automation.CadApiService(Me, Function() myFrame, Function() documentSessionActive, Function() Enabled AndAlso Not IsDisposed)
            ' Add-ins ask for permission by feature name. Any name not listed is denied.
            customizationApi.PermissionEvaluator = Function(feature As String)
                                                       Select Case feature
                                                           Case "sheetmetal"
                                                               Return IsSheetMetalAllowed()
                                                           Case "analysis"
                                                               Return IsAnalysisAllowed()
                                                           Case "customization", "exchange"
                                                               Return IsCustomAddinAllowed()
                                                           Case Else
                                                               Return False
                                                       End Select
                                                   End Function
            ' "Free" is reported whenever no license session is active. Otherwise the plan enum's
            ' name is returned.
            customizationApi.CurrentPlanProvider = Function()
                                                       Dim session = LicenseManager.CurrentSession
                                                       If Not session.IsActive Then
                                                           Return "Free"
                                                       End If
                                                       Return session.Plan.ToString()
                                                   End Function
            customizationApi.FileExportPermissionEvaluator = AddressOf IsExportFormatAllowed
            customizationApi.InteractiveCommandLauncher = Sub(id) ExecuteShortcutCommand(id, Keys.None)
            ' The project and normalized path are installed first and the session is marked
            ' active. Selection events are re-hooked, the pattern, width and colour combos are
            ' refreshed, and the drawing screen is shown, mirroring what opening a document in the
            ' form does.
            customizationApi.DocumentOpener = Sub(loaded)
                                                  myFrame.Project = loaded
                                                  currentDocumentFilePath = NormalizeDocumentFilePath(loaded.FileName)
                                                  documentSessionActive = True
                                                  HookSelectObjectChanged()
                                                  RefreshLinePatternCombo()
                                                  RefreshLineWidthCombo()
                                                  RefreshColorCombo()
                                                  UpdateDocumentTitle()
                                                  ShowDrawingScreen()
                                              End Sub
            ' The catalog calls RegisterCustomizationTabs for each add-in it loads, and consults
            ' IsCustomAddinAllowed before accepting custom add-ins.
            customizationCatalog = New Automation.AddinCatalog(CType(customizationApi, Api.ICadApi), AddressOf RegisterCustomizationTabs) With {.CustomAddinsAllowed = AddressOf IsCustomAddinAllowed}
            customizationCatalog.Load(Automation.AddinCatalog.SearchDirectories)
            customizationServer = New Automation.LocalCadServer(CType(customizationApi, Api.ICadApi), Nothing)

            Dim customizationTab = New Krypton.Ribbon.KryptonRibbonTab() With {.Text = CustomText("カスタマイズ", "Customization")}
            Dim customizationGroup = New Krypton.Ribbon.KryptonRibbonGroup() With {.TextLine1 = CustomText("拡張機能", "Extensions"), .Image = Nothing}
            customizationTab.Groups.Add(customizationGroup)
            Dim addinStatus = New Krypton.Ribbon.KryptonRibbonGroupButton() With {
                .TextLine1 = CustomText("読込状況", "Add-in status"),
                .TextLine2 = "",
                .ImageLarge = My.Resources.DLL読み込み状況48,
                .ImageSmall = My.Resources.DLL読み込み状況24
            }
            AddHandler addinStatus.Click, AddressOf ShowCustomizationInfo
            Dim addinFolder = New Krypton.Ribbon.KryptonRibbonGroupButton() With {
                .TextLine1 = CustomText("DLLフォルダー", "Add-in folder"),
                .TextLine2 = "",
                .ImageLarge = My.Resources.DLLフォルダー48,
                .ImageSmall = My.Resources.DLLフォルダー24
            }
            AddHandler addinFolder.Click, AddressOf OpenCustomizationFolder
            ' Each command gets its own triple, fixed at Large size. The group icon is taken from
            ' the first command added.
            For Each customizationCommand In New Krypton.Ribbon.KryptonRibbonGroupButton() {addinStatus, addinFolder}
                Dim cgt = New Krypton.Ribbon.KryptonRibbonGroupTriple With {.MinimumSize = Krypton.Ribbon.GroupItemSize.Large, .MaximumSize = Krypton.Ribbon.GroupItemSize.Large}
                If customizationGroup.Items.Count = 0 Then
                    customizationGroup.Image = If(customizationCommand.ImageLarge, customizationCommand.ImageSmall)
                End If
                cgt.Items.Add(customizationCommand)
                customizationGroup.Items.Add(cgt)
            Next
            KryptonRibbon1.RibbonTabs.Add(customizationTab)
            ' The built-in tab is recorded here so that ShutdownCustomization removes it along
            ' with the add-in tabs.
            customizationTabs.Add(customizationTab)
            ' The Idle handler refreshes the add-in buttons' enabled state whenever the message
            ' loop goes idle.
            AddHandler Application.Idle, AddressOf UpdateCustomizationButtons
        Catch ex As Exception
            Automation.AddinCatalog.Log("Host initialization: " & ex.ToString())
            ShutdownCustomization()
            MessageBox.Show(
                Me,
                CustomText("カスタマイズ機能を開始できませんでした。", "Customization could not start.") & Environment.NewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Custom add-ins are allowed only for an active session on the STD or PRO plan.
    ''' </summary>
    Private Function IsCustomAddinAllowed() As Boolean
        With LicenseManager.CurrentSession
            Return .IsActive AndAlso (.Plan = AppLicensePlan.STD OrElse .Plan = AppLicensePlan.PRO)
        End With
    End Function


    ''' <summary>
    ''' Tabs, buttons and images are collected in local lists and are copied to the shared lists
    ''' only after every tab has been added to the ribbon. On failure, the local tabs are removed
    ''' from the ribbon, the loaded images are disposed, and the exception is rethrown to the
    ''' catalog.
    ''' </summary>
    Private Sub RegisterCustomizationTabs(addin As Automation.LoadedAddin)
        Dim tabs As New List(Of Krypton.Ribbon.KryptonRibbonTab)
        Dim buttons As New List(Of (Button As Krypton.Ribbon.KryptonRibbonGroupButton, RequiresDocument As Boolean))
        Dim images As New List(Of Image)
        Try
            For Each tab As Api.RibbonTab In addin.Tabs
                ' Tags combine the add-in id with the tab or button id, separated by a colon.
                Dim target = New Krypton.Ribbon.KryptonRibbonTab() With {.Text = tab.Text, .Tag = addin.Id & ":" & tab.Id}
                tabs.Add(target)
                For Each panel In tab.Panels
                    Dim group = New Krypton.Ribbon.KryptonRibbonGroup() With {.TextLine1 = panel.Text, .Image = Nothing}
                    target.Groups.Add(group)
                    For Each definition In panel.Buttons
                        Dim item = New Krypton.Ribbon.KryptonRibbonGroupButton() With {
                            .TextLine1 = definition.Text,
                            .TextLine2 = ""
                        }
                        item.Tag = addin.Id & ":" & definition.Id
                        item.ImageLarge = Nothing
                        item.ImageSmall = Nothing
                        With item.ToolTipValues
                            .Heading = definition.Text
                            .Description = definition.Description
                        End With
                        If definition.SmallIconPath IsNot Nothing Then
                            item.ImageSmall = LoadCustomizationImage(addin.Directory, definition.SmallIconPath, images)
                        End If
                        If definition.LargeIconPath IsNot Nothing Then
                            item.ImageLarge = LoadCustomizationImage(addin.Directory, definition.LargeIconPath, images)
                        End If
                        Dim command = definition.Command
                        ' The command is copied into a local first, so each button's handler
                        ' captures its own definition's command.
                        AddHandler item.Click, Sub() RunCustomization(command)
                        Dim groupItem = New Krypton.Ribbon.KryptonRibbonGroupTriple With {.MinimumSize = Krypton.Ribbon.GroupItemSize.Large, .MaximumSize = Krypton.Ribbon.GroupItemSize.Large}
                        If group.Items.Count = 0 Then
                            group.Image = If(item.ImageLarge, item.ImageSmall)
                        End If
                        groupItem.Items.Add(item)
                        group.Items.Add(groupItem)
                        ' RequiresDocument is kept beside the button for
                        ' UpdateCustomizationButtons.
                        buttons.Add((item, definition.RequiresDocument))
                    Next
                Next
            Next
            For Each tab As Krypton.Ribbon.KryptonRibbonTab In tabs
                KryptonRibbon1.RibbonTabs.Add(tab)
            Next
            customizationTabs.AddRange(tabs)
            customizationButtons.AddRange(buttons)
            customizationImages.AddRange(images)
        Catch
            For Each tab As Krypton.Ribbon.KryptonRibbonTab In tabs
                KryptonRibbon1.RibbonTabs.Remove(tab)
            Next
            For Each loadedImage In images
                loadedImage.Dispose()
            Next
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Image.FromFile keeps the file locked until the image is disposed. Cloning and then disposing
    ''' the source releases the add-in's icon file, and the clone is tracked in images so it can be
    ''' disposed later.
    ''' </summary>
    Private Shared Function LoadCustomizationImage(directory As String, relative As String, images As List(Of Image)) As Image
        Using source = Image.FromFile(Automation.AddinCatalog.LocalFile(directory, relative))
            Dim clone = CType(source.Clone(), Image)
            images.Add(clone)
            Return clone
        End Using
    End Function

    ''' <summary>
    ''' A button is enabled only when no customization is running, and either it needs no document
    ''' or a document session is open with the selection action active.
    ''' </summary>
    Private Sub UpdateCustomizationButtons(sender As Object, e As EventArgs)
        Dim selecting = documentSessionActive AndAlso TypeOf myFrame?.ActiveAction Is RalveLin.Actions.SelectObjectsAction
        For Each candidate In customizationButtons
            candidate.Button.Enabled = Not customizationRunning AndAlso (Not candidate.RequiresDocument OrElse selecting)
        Next
    End Sub

    ''' <summary>
    ''' The Idle handler is removed and pending work is cancelled before the server, catalog and API
    ''' service are disposed. The ribbon tabs and owned images are then removed and disposed, and
    ''' the lists are cleared so a later initialization starts empty.
    ''' </summary>
    Private Sub ShutdownCustomization()
        RemoveHandler Application.Idle, AddressOf UpdateCustomizationButtons
        customizationCancellation.Cancel()
        customizationServer?.Dispose()
        customizationServer = Nothing
        customizationCatalog?.Dispose()
        customizationCatalog = Nothing
        customizationApi?.Dispose()
        customizationApi = Nothing
        For Each tab As Krypton.Ribbon.KryptonRibbonTab In customizationTabs
            KryptonRibbon1.RibbonTabs.Remove(tab)
        Next
        customizationTabs.Clear()
        customizationButtons.Clear()
        For Each loadedImage In customizationImages
            loadedImage.Dispose()
        Next
        customizationImages.Clear()
    End Sub

#Region " Windows フォーム デザイナーで生成されたコード "

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            ' The call sits in Finally so the base form is disposed even if disposing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
#End Region
End Class
