' Builds the sheet-metal ribbon groups and buttons, whose clicks go through the canvas's
' repeatable-command path, and opens a floating operation window for a parsed sheet-metal command
' once the permission, project and model-view checks pass. Keyboard shortcuts load lazily from a
' JSON profile in the local profile folder, falling back to defaults. Each key press is dispatched
' first to commands that need no document and then to document commands, which run only if the
' frame reports them enabled. The update service and its window are created on demand, and an
' update is applied by closing the form and cancelling the request if the close was refused. The
' constructor sets the preview mode and the global settings file name before the components
' initialize, and a viewport host wraps the model canvas with a layout menu.
Imports System.Threading
Imports Microsoft.Win32
Imports Velopack
Imports System.IO
Imports System.Text.Json
Imports System.Globalization
Imports RalveLin.Actions
Imports RalveLin.Forms
Imports RalveLin.GeoObject
Imports RalveLin
Imports RalveLin.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports RalveLin.UserInterface
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports Action = RalveLin.Actions.Action
Imports Path = System.IO.Path
Imports Button = System.Windows.Forms.Button
Imports CheckBox = System.Windows.Forms.CheckBox
Imports KeyEventArgs = System.Windows.Forms.KeyEventArgs
Imports Keys = System.Windows.Forms.Keys
Imports Point = System.Drawing.Point
Imports Rectangle = System.Drawing.Rectangle
Imports Size = System.Drawing.Size
Imports Control = System.Windows.Forms.Control

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements IHoleEditorHost, UserInterface.ICommandHandler
    Friend analysisWindows As New Dictionary(Of String, Form)
    Private ReadOnly analysisButtons As New List(Of KryptonRibbonGroupButton)
    Private ReadOnly customizationButtons As New List(Of (Button As KryptonRibbonGroupButton, RequiresDocument As Boolean))
    Private ReadOnly customizationImages As New List(Of Image)
    Private ReadOnly customizationTabs As New List(Of KryptonRibbonTab)
    Private ReadOnly customizationCancellation As New CancellationTokenSource
    ''' <summary>
    ''' Holds every button made by AddSheetMetalButton; each button's Enabled comes from
    ''' IsSheetMetalAllowed at the moment it is created.
    ''' </summary>
    Private ReadOnly sheetMetalButtons As New List(Of KryptonRibbonGroupButton)
    ''' <summary>
    ''' Cancelled once in ShutdownUpdates; a CancellationTokenSource cannot be reset, so its token
    ''' stays cancelled for the rest of the form's life.
    ''' </summary>
    Private ReadOnly updateLifetime As New CancellationTokenSource
    Private toolbarLayerDisplayName As String = ""
    Private toolbarLayerDisplayColor As Color = Color.Black
    Private printableViews As New List(Of IView)

    '現在の選択状態保持
    Dim _currentKLineMode As KLineMode = KLineMode.KLine1
    Dim _currentLineMode As LineMode = LineMode.Line1
    Dim _currentCircleMode As CircleMode = fmMain.CircleMode.Circle2
    Dim _currentArcMode As ArcMode = fmMain.ArcMode.Arc2
    Dim _currentRectMode As RectMode = fmMain.RectMode.Rect1
    Dim _currentELLMode As ELLMode = fmMain.ELLMode.ELL1
    Dim _currentEARCMode As EARCMode = fmMain.EARCMode.ELLA1
    Dim _currentHATMode As HATMode = fmMain.HATMode.HAT1
    Dim _currentSPLINEMode As SplineMode = fmMain.SplineMode.SPLINE1
    Dim _currentTENMode As TenMode = fmMain.TenMode.POINT1
    Dim _currentBOXMode As BOXMode = fmMain.BOXMode.BOX1
    Dim _currentEXMode As EXMode = fmMain.EXMode.EX1
    Dim _currentMENMode As MENMode = fmMain.MENMode.MEN1
    Dim _currentWPMode As WPMode = fmMain.WPMode.WP1
    Dim _currentTRIMMode As TRIMMode = fmMain.TRIMMode.TRIM1
    Dim _currentFILLETMode As FILLETMode = fmMain.FILLETMode.FILLET1
    Dim _currentARRAYMode As ARRAYMode = fmMain.ARRAYMode.ARRAY1
    Dim _currentSECTIONMode As SECTIONMode = fmMain.SECTIONMode.SECTION1
    Dim _currentFILLET3DMode As FILLET3DMode = fmMain.FILLET3DMode.FILLET1
    Dim _currentMEN3DMode As MEN3DMode = fmMain.MEN3DMode.MEN3D1
    Dim _currentDANMEN3DMode As DANMEN3DMode = fmMain.DANMEN3DMode.DANMEN3D1
    Dim _currentTEXTMode As TEXTMode = fmMain.TEXTMode.TEXT1
    Dim _current3DIMMode As DIMMode3 = fmMain.DIMMode3.DIM1
    Dim _currentLDMode As LDMode = fmMain.LDMode.LD1
    Dim _currentPRMode As PRMode = fmMain.PRMode.PR1

    Friend WithEvents GP2_btnEdit1 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit2 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit3 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit4 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit5 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit6 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit7 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit8 As New KryptonRibbonGroupButton
    Friend WithEvents GP2_btnEdit9 As New KryptonRibbonGroupButton
    Friend WithEvents btnARRAY As New KryptonRibbonGroupButton
    Friend WithEvents GP3_btnModelEdit1 As New KryptonRibbonGroupButton
    Friend WithEvents GP3_btnModelEdit2 As New KryptonRibbonGroupButton
    Friend WithEvents GP3_btnModelEdit3 As New KryptonRibbonGroupButton
    Dim _currentBlockMode As BLOCKMode = fmMain.BLOCKMode.BLOCK1

    Private iso_button As String = "MenuId.Projection.Direction.Isometric"

    ''' <summary>
    ''' The caption comes from the localized key "SheetMetal.Group." plus key, and the minimum width
    ''' is the measured caption width plus 16 pixels, so an 80-pixel caption gives a 96-pixel group.
    ''' Each group is appended to sheetMetalTab, so the call order sets the group order.
    ''' </summary>
    Private Function AddSheetMetalGroup(key As String) As KryptonRibbonGroup
        Dim groupText As String = RibbonText.Text("SheetMetal.Group." & key)
        Dim group As New KryptonRibbonGroup With {
            .TextLine1 = groupText,
            .DialogBoxLauncher = False,
            .MinimumWidth = TextRenderer.MeasureText(groupText, Font).Width + 16
        }
        sheetMetalTab.Groups.Add(group)
        Return group
    End Function

    ''' <summary>
    ''' Text keys are built from the enum member name, so a command named X reads
    ''' "SheetMetal.X.Line1", ".Line2" and ".Tip". The tooltip heading comes from the string table
    ''' under the command id, which is also stored in Tag.
    ''' </summary>
    Private Sub AddSheetMetalButton(group As KryptonRibbonGroup, command As SheetMetalCommand, Optional imageLarge As Image = Nothing, Optional imageSmall As Image = Nothing)
        Dim textKey As String = "SheetMetal." & command.ToString()
        Dim commandId As String = SheetMetalCommandAction.CommandId(command)
        Dim sheetMetalButton As New KryptonRibbonGroupButton With {
            .TextLine1 = RibbonText.Text(textKey & ".Line1"),
            .TextLine2 = RibbonText.Text(textKey & ".Line2"),
            .ImageLarge = imageLarge,
            .ImageSmall = imageSmall,
            .ButtonType = GroupButtonType.Push,
            .Tag = commandId,
            .Enabled = IsSheetMetalAllowed()
        }
        With sheetMetalButton.ToolTipValues
            .Heading = StringTable.GetString(commandId)
            .Description = RibbonText.Text(textKey & ".Tip")
        End With
        sheetMetalButtons.Add(sheetMetalButton)
        ' The lambda captures this call's commandId, so each button sends its own id through the
        ' canvas rather than calling ExecuteSheetMetalCommand directly.
        AddHandler sheetMetalButton.Click, Sub(sender, e) CadCanvas1.ExecuteRepeatableCommand(commandId)

        ' Each button gets its own triple fixed at Large on both limits, so it never shrinks to a
        ' small or medium layout when the ribbon narrows.
        Dim triple As New KryptonRibbonGroupTriple With {
            .MinimumSize = GroupItemSize.Large,
            .MaximumSize = GroupItemSize.Large
        }
        triple.Items.Add(sheetMetalButton)
        ' Only the first button added to a group supplies the group image, preferring its large
        ' image and using the small one when the large is Nothing; the ribbon shows this image
        ' when the group is collapsed.
        If group.Items.Count = 0 Then
            group.Image = If(sheetMetalButton.ImageLarge, sheetMetalButton.ImageSmall)
        End If
        group.Items.Add(triple)
    End Sub

    ''' <summary>
    ''' Returns False only when the id is not a sheet-metal command, which leaves it to other
    ''' handlers. Once the id parses, it returns True even when the license or state check stops the
    ''' command, so the id is never passed on.
    ''' </summary>
    Private Function ExecuteSheetMetalCommand(id As String) As Boolean
        Dim command As SheetMetalCommand
        If Not SheetMetalCommandAction.TryParseCommand(id, command) Then
            Return False
        End If
        If Not EnsureSheetMetalLicense() Then
            Return True
        End If
        If Not CanOpenSheetMetalCommand() Then
            Return True
        End If

        ' The current selection is taken when the command starts; with no selection, the
        ' null-conditional passes Nothing instead of throwing.
        Dim sheetMetalAction = New SheetMetalCommandAction(command, GetCurrentSelectedObjects()?.ToArray())
        ' The action is installed on the frame before the window attaches to it, so the window
        ' binds to the action that is already active.
        myFrame.SetAction(sheetMetalAction)

        ' A new window is created on every run and replaces the reference held in
        ' sheetMetalWindow.
        sheetMetalWindow = New SheetMetalOperationForm
        sheetMetalWindow.Attach(sheetMetalAction)

        ' The height is capped at the work-area height minus 40. X aims 30 pixels inside the
        ' form's right edge but stays within the work area: with a work area from 0 to 1920, form
        ' Right 1900 and width 400, X = max(0, min(1470, 1520)) = 1470. Y aims 100 pixels below
        ' the form's top, clamped the same way.
        Dim workArea = Screen.FromControl(Me).WorkingArea
        sheetMetalWindow.Height = Math.Min(sheetMetalWindow.Height, workArea.Height - 40)
        sheetMetalWindow.Location = New Point(
            Math.Max(workArea.Left,
                     Math.Min(Me.Right - sheetMetalWindow.Width - 30,
                              workArea.Right - sheetMetalWindow.Width)),
            Math.Max(workArea.Top,
                     Math.Min(Me.Top + 100,
                              workArea.Bottom - sheetMetalWindow.Height)))

        ' Shown modeless and owned by the main form, so it stays above the form while the drawing
        ' remains usable.
        sheetMetalWindow.Show(Me)
        Return True
    End Function

    ''' <summary>
    ''' Shared by the execute and update paths, so a button is enabled exactly when a click would
    ''' open the window: permission granted, a project loaded, and a ModelView active.
    ''' </summary>
    Private Function CanOpenSheetMetalCommand() As Boolean
        Return IsSheetMetalAllowed() AndAlso myFrame?.Project IsNot Nothing AndAlso
            TypeOf myFrame.ActiveView Is ModelView
    End Function

    ''' <summary>
    ''' Claims only ids that parse as sheet-metal commands and returns False for the rest, so other
    ''' update handlers can answer them.
    ''' </summary>
    Private Function UpdateSheetMetalCommand(id As String, state As CommandState) As Boolean
        Dim command As SheetMetalCommand
        If Not SheetMetalCommandAction.TryParseCommand(id, command) Then
            Return False
        End If

        state.Enabled = CanOpenSheetMetalCommand()
        Return True
    End Function

    Private ReadOnly Property ShortcutFilePath As String
        Get
            Return Path.Combine(DeploymentSettings.LocalProfile, "shortcuts.json")
        End Get
    End Property

    ''' <summary>
    ''' The catalog, defaults and file are loaded once, while shortcutCommands is still Nothing. A
    ''' profile file replaces the defaults, and if reading fails the defaults stay and the message
    ''' is kept for the settings dialog. The handler is attached to the message filter on every
    ''' call, once the filter exists.
    ''' </summary>
    Private Sub InitializeKeyboardShortcuts()
        If shortcutCommands Is Nothing Then
            shortcutCommands = ShortcutCatalog.Create()
            registeredShortcuts = ShortcutProfile.Defaults()
            Try
                If File.Exists(ShortcutFilePath) Then
                    registeredShortcuts = ShortcutProfile.ReadFile(ShortcutFilePath, shortcutCommands)
                End If
            Catch ex As Exception
                shortcutLoadError = ex.Message
            End Try
        End If
        If deleteKeyMessageFilter IsNot Nothing Then
            deleteKeyMessageFilter.ShortcutHandler = AddressOf HandleRegisteredShortcut
        End If
    End Sub

    ''' <summary>
    ''' Loading first guarantees the dialog gets a catalog and a profile. The save callback writes
    ''' the file before swapping the in-memory profile, so if Save throws, the running bindings and
    ''' the error text stay as they were.
    ''' </summary>
    Private Sub ShowShortcutSettings()
        InitializeKeyboardShortcuts()
        Using dialog As New ShortcutSettingsForm(
            shortcutCommands,
            registeredShortcuts,
            Sub(profile)
                profile.Save(ShortcutFilePath)
                registeredShortcuts = profile
                shortcutLoadError = Nothing
            End Sub,
            shortcutLoadError)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Goes through the canvas with ShortcutCommandId, which ExecuteShortcutCommand maps to the
    ''' settings dialog.
    ''' </summary>
    Private Sub TAB3_btnShortcuts_Click(sender As Object, e As EventArgs)
        CadCanvas1.ExecuteRepeatableCommand(ShortcutCommandId)
    End Sub

    Private Function CreateShortcutRibbonButton() As KryptonRibbonGroupButton
        Dim shortcutButton As New KryptonRibbonGroupButton
        With shortcutButton
            .TextLine1 = RibbonText.Text("Label.ShortcutsLine1")
            .TextLine2 = RibbonText.Text("Label.ShortcutsLine2")
            .ButtonType = GroupButtonType.Push
            .ImageLarge = CType(My.Resources.ResourceManager.GetObject("ShortcutKeyboard48"), Image)
            .ImageSmall = CType(My.Resources.ResourceManager.GetObject("ShortcutKeyboard24"), Image)
            With .ToolTipValues
                .Heading = RibbonText.Text("Label.Shortcuts")
                .Description = RibbonText.Text("Tip.Shortcuts")
                .EnableToolTips = True
            End With
            AddHandler .Click, AddressOf TAB3_btnShortcuts_Click
        End With
        Return shortcutButton
    End Function

    ''' <summary>
    ''' Returning True means the key was consumed. An unbound key is consumed only if it is one of
    ''' DefaultShortcutKeys. A bound key is always consumed, but it runs nothing when it is an
    ''' auto-repeat or when another shortcut is already running.
    ''' </summary>
    Private Function HandleRegisteredShortcut(key As Keys, repeated As Boolean) As Boolean
        If registeredShortcuts Is Nothing Then
            Return False
        End If

        Dim id As String = Nothing
        If Not registeredShortcuts.Bindings.TryGetValue(key, id) Then
            Return DefaultShortcutKeys.Contains(key)
        End If
        If shortcutExecuting OrElse repeated Then
            Return True
        End If

        ' The flag blocks re-entry while a command runs, for example while it shows a dialog that
        ' pumps key messages. Finally clears it even on failure, and the error is shown to the
        ' user instead of leaving this method.
        shortcutExecuting = True
        Try
            ExecuteShortcutCommand(id, key)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, ShortcutText.GetText("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            shortcutExecuting = False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Dispatch happens in two stages. The first Select handles ids that must work with no document
    ''' open and returns early.
    ''' </summary>
    Private Sub ExecuteShortcutCommand(id As String, key As Keys)
        Select Case id
            Case ShortcutCommandId
                ShowShortcutSettings()
                Return
            Case "Shortcut.Help"
                btn_help_Click(Me, EventArgs.Empty)
                Return
            Case "Shortcut.About"
                btn_about_Click(Me, EventArgs.Empty)
                Return
            Case "MenuId.File.New"
                ToolStripButton10_Click(Me, EventArgs.Empty)
                Return
            Case "MenuId.File.Open"
                ToolStripButton9_Click(Me, EventArgs.Empty)
                Return
        End Select

        ' Every id below needs an active document session with a frame and a loaded project;
        ' without them the shortcut is silently ignored.
        If Not documentSessionActive OrElse myFrame Is Nothing OrElse myFrame.Project Is Nothing Then
            Return
        End If

        Select Case id
            Case "MenuId.File.Save", "MenuId.File.Save.As"
                ExecuteDocumentSave(id = "MenuId.File.Save.As")
            Case "MenuId.File.Print"
                ' The print page lies on the file screen, hidden while the drawing is shown.
                ShowFileScreen()
                ShowFilePrintPage()
            Case Else
                ' The remaining commands act on the drawing, so they are skipped while the drawing
                ' panel is hidden, for example while the file screen is up.
                If Not DrawPanel.Visible Then
                    Return
                End If

                If id = "Shortcut.Hole" Then
                    HoleButtonClick(Me, EventArgs.Empty)
                    Return
                End If
                If id = "Shortcut.Analysis.Materials" Then
                    OpenAnalysisMaterials(Me, EventArgs.Empty)
                    Return
                End If
                If id = "Shortcut.Analysis.Simplify" Then
                    OpenAnalysisSimplification(Me, EventArgs.Empty)
                    Return
                End If
                ' Other analysis ids use the form "Shortcut.Analysis.<number>.<name>", so
                ' "Shortcut.Analysis.2.Mass" calls OpenAnalysis(2, "Mass"). The Materials and
                ' Simplify ids share the prefix and must be tested first. An id that does not
                ' split this way throws, and HandleRegisteredShortcut reports the error.
                If id.StartsWith("Shortcut.Analysis.", StringComparison.Ordinal) Then
                    Dim pieces = id.Split("."c)
                    OpenAnalysis(Integer.Parse(pieces(2), CultureInfo.InvariantCulture), pieces(3))
                    Return
                End If

                ' Delete is first offered to the frame's key preprocessing as a synthetic Delete
                ' key. Only if nothing handles it does it fall through to the generic command
                ' path.
                If id = "MenuId.Object.Delete" Then
                    Dim keyArgs As New RalveLin.Substitutes.KeyEventArgs(RalveLin.Substitutes.Keys.Delete)
                    myFrame.PreProcessKeyDown(keyArgs)
                    If keyArgs.Handled Then
                        Return
                    End If
                End If

                ' Generic ids run only if the frame's update handler enables them. They run on the
                ' active view's canvas when that canvas is a CadCanvas, and on CadCanvas1
                ' otherwise.
                Dim state As New CommandState
                myFrame.OnUpdateCommand(id, state)
                If state.Enabled Then
                    Dim modelCanvas As CadCanvas = TryCast(myFrame.ActiveView?.Canvas, CadCanvas)
                    If modelCanvas Is Nothing Then
                        modelCanvas = CadCanvas1
                    End If
                    modelCanvas.ExecuteRepeatableCommand(id)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The updater is created once and its Changed handler attached once. A closed or disposed
    ''' update window is rebuilt and shown; a live one is only activated. Any failure is reported as
    ''' a warning instead of propagating.
    ''' </summary>
    Private Sub btn_update_Click(sender As Object, e As EventArgs) Handles btn_update.Click
        Try
            If updater Is Nothing Then
                updater = New UpdateService(Nothing)
                AddHandler updater.Changed, AddressOf UpdateStatusChanged
            End If
            If updateWindow Is Nothing OrElse updateWindow.IsDisposed Then
                updateWindow = New UpdateForm(updater)
                AddHandler updateWindow.ApplyRequested, AddressOf ApplyDownloadedUpdate
                updateWindow.Show(Me)
            Else
                updateWindow.Activate()
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, DialogText.Get("更新の設定"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Changed can fire after the form has begun closing, so the method returns before touching
    ''' disposed controls.
    ''' </summary>
    Private Sub UpdateStatusChanged()
        If IsDisposed OrElse Disposing OrElse updater Is Nothing Then
            Return
        End If

        btn_update.Text = If(
            updater.CanApply, RibbonText.Text("Update.Ready"), RibbonText.Text("Update.Check")
        )
        Dim newVersion = updater.AvailableVersion
        ' The label and tooltip appear only for a non-blank version: "1.2" gives the label text
        ' plus a new line and "Ver. 1.2", and the version is formatted into the localized tip. A
        ' blank version hides the label and clears both texts.
        Dim hasVersion = Not String.IsNullOrWhiteSpace(newVersion)
        lbl_updateAvailable.Text = If(hasVersion, RibbonText.Text("Update.Available") &
                                      Environment.NewLine & "Ver. " & newVersion, "")
        lbl_updateAvailable.Visible = hasVersion
        ToolTip1.SetToolTip(lbl_updateAvailable, If(hasVersion, String.Format(RibbonText.Text("Update.AvailableTip"), newVersion), ""))
    End Sub

    ''' <summary>
    ''' After confirmation, the apply is requested before Close so it is pending during shutdown. If
    ''' the form is still undisposed afterwards, the close was cancelled, for example at the save
    ''' prompt, and the pending apply is withdrawn. An exception also withdraws it before the
    ''' message is shown.
    ''' </summary>
    Private Sub ApplyDownloadedUpdate()
        If MessageBox.Show(
            Me,
            "図面を保存してCyneViaを終了し、更新後に再起動します。" & Environment.NewLine &
            "未保存の図面がある場合は、この後に通常の保存確認が表示されます。続けますか？",
            "更新を適用",
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Exclamation) <> DialogResult.OK Then
            Return
        End If

        Try
            updater.RequestApplyAfterClose()
            Close()
            If Not IsDisposed Then
                UpdateService.CancelApply()
            End If
        Catch ex As Exception
            UpdateService.CancelApply()
            MessageBox.Show(Me, ex.Message, DialogText.Get("更新を適用できません"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the lifetime token, detaches the status handler so no callbacks reach a closing
    ''' form, and stops any download in progress.
    ''' </summary>
    Private Sub ShutdownUpdates()
        updateLifetime.Cancel()
        If updater IsNot Nothing Then
            RemoveHandler updater.Changed, AddressOf UpdateStatusChanged
            updater.CancelDownload()
        End If
    End Sub

    ''' <summary>
    ''' The startup process and the global settings file handler are configured before
    ''' InitializeComponent. In preview mode the window is kept off the taskbar and made fully
    ''' transparent, so it never appears.
    ''' </summary>
    Public Sub New()
        ConfigureStartupProcess(Environment.GetCommandLineArgs())
        RegisterGlobalSettingsFileNameHandler()
        RibbonText.ApplyStartupLanguage()
        startupPreviewMode = IsPreviewGenerationRequest(Environment.GetCommandLineArgs())
        SetInitialWindowIcon()
        InitializeComponent()
        If startupPreviewMode Then
            ShowInTaskbar = False
            Opacity = 0
        End If
        KryptonRibbon1.RibbonFileAppButton.FormCloseBoxVisible = True
        KryptonRibbon1.AllowMinimizedChange = False
    End Sub

    ''' <summary>
    ''' Skipped in the designer. The icon extracted from the executable is cloned because the Using
    ''' block disposes the original, and any failure leaves the default icon in place.
    ''' </summary>
    Private Sub SetInitialWindowIcon()
        If System.ComponentModel.LicenseManager.UsageMode <> System.ComponentModel.LicenseUsageMode.Designtime Then
            Try
                Using appIcon As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                    If appIcon IsNot Nothing Then
                        Me.Icon = CType(appIcon.Clone(), System.Drawing.Icon)
                    End If
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Preview runs skip all of this. BeginInvoke queues the icon refresh, so it runs after the
    ''' Shown handler returns.
    ''' </summary>
    Private Sub fmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not startupPreviewMode Then
            BeginInvoke(New MethodInvoker(AddressOf RefreshTaskbarIconAfterShown))
            InitializeUpdates()
            InitializeCustomization()
        End If
    End Sub

    ''' <summary>
    ''' Setting a clone reassigns the icon now that the window handle exists. The guards skip a form
    ''' that is disposed, disposing or without a handle.
    ''' </summary>
    Private Sub RefreshTaskbarIconAfterShown()
        If Not IsDisposed AndAlso Not Disposing AndAlso IsHandleCreated AndAlso Me.Icon IsNot Nothing Then
            Try
                Me.Icon = CType(Me.Icon.Clone(), System.Drawing.Icon)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The shared flag limits registration to once per process. Global settings are then reloaded
    ''' so they come from the file this handler names, except in preview processes.
    ''' </summary>
    Friend Shared Sub RegisterGlobalSettingsFileNameHandler()
        If Not globalSettingsFileNameHandlerRegistered Then
            AddHandler RalveLin.SettingsGlobalFileName.GetGlobalSettingsFileName, AddressOf GetCyneViaGlobalSettingsFileName
            globalSettingsFileNameHandlerRegistered = True
            If Not IsPreviewGenerationRequest(Environment.GetCommandLineArgs()) Then
                RalveLin.Settings.ReloadGlobalSettings()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Preview processes never write global settings, so they cannot overwrite the user's saved
    ''' file.
    ''' </summary>
    Friend Shared Sub ConfigureStartupProcess(args As String())
        If IsPreviewGenerationRequest(args) Then
            RalveLin.SettingsGlobalFileName.neverSaveGlobalSettings = True
        End If
    End Sub

    Private Shared Function GetCyneViaGlobalSettingsFileName() As String
        If IsPreviewGenerationRequest(Environment.GetCommandLineArgs()) Then
            ' Each preview process gets its own file, for example
            ' CyneVia.GlobalSettings.4242.json for process 4242, so concurrent workers never
            ' share one.
            Return Path.Combine(Path.Combine(Path.GetTempPath(), "CyneVia", "PreviewWorkers"), "CyneVia.GlobalSettings." & Process.GetCurrentProcess().Id.ToString() & ".json")
        End If

        ' Normal runs use one file in the local profile folder, creating the folder first so the
        ' name is usable on a first run.
        Dim profileFolder As String = DeploymentSettings.LocalProfile
        If Not Directory.Exists(profileFolder) Then
            Directory.CreateDirectory(profileFolder)
        End If
        Return Path.Combine(profileFolder, "CyneVia.GlobalSettings.json")
    End Function

    Private ReadOnly Property DefaultStatusPrompt As String
        Get
            Return RibbonText.Text("Status.SelectOrRun")
        End Get
    End Property

    ''' <summary>
    ''' Wraps CadCanvas1 in a ModelViewportHost only once: the canvas is removed from its parent,
    ''' handed to the host, and the host takes its place in front. If the frame or the canvas is
    ''' missing, or the canvas has no parent yet, nothing changes and a later call can retry.
    ''' </summary>
    Private Sub InitializeModelViewportHost()
        If modelViewportHost Is Nothing AndAlso myFrame IsNot Nothing AndAlso CadCanvas1 IsNot Nothing Then
            Dim canvasParent As Control = CadCanvas1.Parent
            If canvasParent IsNot Nothing Then
                canvasParent.Controls.Remove(CadCanvas1)
                modelViewportHost = New RalveLin.Forms.ModelViewportHost(myFrame, CadCanvas1)
                canvasParent.Controls.Add(modelViewportHost)
                modelViewportHost.BringToFront()
                InitializeModelViewportMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A non-null viewportSplitButton means the menu already exists, so repeated calls add nothing.
    ''' Each leaf item is built by CreateViewportCommandItem with its command id, and the three-pane
    ''' layouts are split into equal-split and one-large-pane sets by a separator.
    ''' </summary>
    Private Sub InitializeModelViewportMenu()
        If viewportSplitButton IsNot Nothing Then
            Return
        End If

        viewportSplitButton = New ToolStripDropDownButton With {
            .Name = "ModelViewportSplitButton",
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = CreateModelViewportIcon(),
            .ImageTransparentColor = Color.Magenta,
            .Text = RibbonText.Text("Viewport.Menu"),
            .ToolTipText = RibbonText.Text("Viewport.Tip")
        }
        viewportSplitButton.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.Single"), ModelViewportSingleCommandId))

        Dim twoItem As New ToolStripMenuItem(RibbonText.Text("Viewport.Two"))
        twoItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.LeftRight"), ModelViewportTwoVerticalCommandId))
        twoItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.TopBottom"), ModelViewportTwoHorizontalCommandId))
        viewportSplitButton.DropDownItems.Add(twoItem)

        Dim threeItem As New ToolStripMenuItem(RibbonText.Text("Viewport.Three"))
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.ThreeColumns"), ModelViewportThreeVerticalCommandId))
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.ThreeRows"), ModelViewportThreeHorizontalCommandId))
        threeItem.DropDownItems.Add(New ToolStripSeparator())
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.LargeLeft"), ModelViewportThreeLeftCommandId))
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.LargeRight"), ModelViewportThreeRightCommandId))
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.LargeTop"), ModelViewportThreeTopCommandId))
        threeItem.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.LargeBottom"), ModelViewportThreeBottomCommandId))
        viewportSplitButton.DropDownItems.Add(threeItem)

        viewportSplitButton.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.Four"), ModelViewportFourCommandId))
        viewportSplitButton.DropDownItems.Add(New ToolStripSeparator())
        viewportSplitButton.DropDownItems.Add(CreateViewportCommandItem(RibbonText.Text("Viewport.StandardFour"), ModelViewportStandardFourCommandId))
        ' The finished drop-down is appended at the end of ToolStrip1.
        ToolStrip1.Items.Add(viewportSplitButton)
    End Sub

End Class
