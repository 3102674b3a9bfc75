' Extends the main form with launching of new document windows, the hole placement tool window, a
' two-step IFC library export, the layer manager and the sheet-metal ribbon. A new document window
' is started as a separate process of the same executable, and its arguments carry a cascaded
' window rectangle that ApplyDocumentStartupBounds reads back in the child. The hole and port-pick
' tool windows are modeless and owned by this form. They are kept to one instance each through the
' holeWindow, ifcLibraryWindow and ifcPortPickWindow fields, and each is paired with an action set
' on myFrame. Sheet-metal buttons are enabled from the current license session, and losing the
' license escapes a running sheet-metal command and closes its window.
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports Velopack
Imports System.Runtime.InteropServices
Imports RalveLin
Imports RalveLin.Actions
Imports CyneVia.Automation
Imports RalveLin.UserInterface
Imports System.Net.Sockets

Partial Public Class fmMain
    Inherits KryptonForm
    Implements IHoleEditorHost, ICommandHandler

    ''' <summary>
    ''' Builds the start info for another instance of this executable from the caller's arguments,
    ''' and always appends a --window-bounds pair that gives the child its first placement.
    ''' </summary>
    Private Function CreateDocumentProcessStartInfo(arguments As String()) As ProcessStartInfo
        Dim startInfo As New ProcessStartInfo(Application.ExecutablePath) With {
            .UseShellExecute = True,
            .WorkingDirectory = Application.StartupPath,
            .WindowStyle = ProcessWindowStyle.Normal
        }

        For Each argument As String In arguments
            ' Null entries are dropped instead of being passed on as empty arguments.
            If argument IsNot Nothing Then
                startInfo.ArgumentList.Add(argument)
            End If
        Next

        Dim workArea As Rectangle = Screen.FromControl(Me).WorkingArea
        ' The cascade step is 32 pixels at 96 DPI, scaled by the current DPI, so it is 48 at 144
        ' DPI, and it never drops below 1.
        Dim offset As Integer = Math.Max(1, CInt(32 * CreateGraphics().DpiX / 96.0))
        ' Both Bounds and RestoreBounds are passed along with whether the form is out of the
        ' Normal state, because Bounds of a maximized or minimized form does not give its normal
        ' size. The position index is one past nextDocumentWindowIndex.
        Dim windowBounds As Rectangle = DocumentWindowPlacement.Cascade(
            Me.Bounds,
            Me.RestoreBounds,
            CUInt(Me.WindowState) <> CUInt(FormWindowState.Normal),
            workArea,
            offset,
            nextDocumentWindowIndex + 1)
        startInfo.ArgumentList.Add("--window-bounds")
        startInfo.ArgumentList.Add(DocumentWindowPlacement.Format(windowBounds))
        ' Each argument is wrapped in double quotes with inner quotes backslash-escaped, so a b"c
        ' becomes "a b\"c". ArgumentList stays filled as well.
        startInfo.Arguments = String.Join(" ", startInfo.ArgumentList.Select(Function(a) """" & a.Replace("""", "\""") & """")) ' Mono's Process.Start reads only Arguments.
        Return startInfo
    End Function

    ''' <summary>
    ''' Returns False and leaves placement unchanged when no --window-bounds value can be read from
    ''' the arguments.
    ''' </summary>
    Private Function ApplyDocumentStartupBounds(arguments As String()) As Boolean
        ' Use the exact launcher bounds, so the child lands on the invoking window's monitor.
        Dim windowBounds As Rectangle = Nothing
        If Not DocumentWindowPlacement.TryRead(arguments, windowBounds) Then
            Return False
        End If

        ' Fit the requested bounds into that monitor's working area.
        Dim workArea As Rectangle = Screen.FromRectangle(windowBounds).WorkingArea
        ' Manual start position and Normal state are set before Bounds, so the assigned rectangle
        ' is where the form opens and is not replaced by default positioning or a maximized state.
        Me.StartPosition = FormStartPosition.Manual
        Me.WindowState = FormWindowState.Normal
        Me.Bounds = DocumentWindowPlacement.Fit(windowBounds, workArea)
        Return True
    End Function

    Private Sub HoleButtonClick(sender As Object, e As EventArgs)
        Me.OpenHoleWindow(New HolePlacementAction())
    End Sub

    Public Sub BeginHoleEdit(selection As HoleEditSelection) Implements IHoleEditorHost.BeginHoleEdit
        ' A null selection is ignored; otherwise the tool opens with an action built from that
        ' selection.
        If selection Is Nothing Then Return
        Me.OpenHoleWindow(New HolePlacementAction(selection))
    End Sub

    Private Sub OpenHoleWindow(action As HolePlacementAction)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return

        ' Only one hole window exists at a time. A live one is brought to the front, and the new
        ' action is discarded without ever being set on myFrame.
        If holeWindow IsNot Nothing AndAlso Not holeWindow.IsDisposed Then
            holeWindow.Activate()
            Return
        End If

        ' The action is set on the frame before the form attaches to it, so both work on the same
        ' instance.
        myFrame.SetAction(action)

        holeWindow = New HoleForm()
        holeWindow.Attach(action)

        Dim workArea As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Placed 30 pixels in from this form's right edge and 100 below its top, then clamped into
        ' the working area. With Right=1000 and width 300, x is 670 unless the area's right edge
        ' is smaller; Max keeps the left and top edges on screen.
        holeWindow.Location = New Point(
            Math.Max(workArea.Left, Math.Min(Me.Right - holeWindow.Width - 30, workArea.Right - holeWindow.Width)),
            Math.Max(workArea.Top, Math.Min(Me.Top + 100, workArea.Bottom - holeWindow.Height)))

        ' Passing this form as owner keeps the tool window above it without making it modal.
        holeWindow.Show(Me)
    End Sub

    Private Sub ExportIfcLibrary()
        ' The format check comes before the project check, so a denied format shows its message
        ' even when no project is open.
        If Not IsExportFormatAllowed("ifc") Then
            ShowExportFormatDenied("ifc")
            Return
        End If
        If myFrame?.Project Is Nothing Then Return

        ' While an export is running, a repeated request only refocuses it: the port-pick window
        ' if it is open, otherwise the definition dialog.
        If ifcLibraryWindow IsNot Nothing AndAlso Not ifcLibraryWindow.IsDisposed Then
            If ifcPortPickWindow IsNot Nothing AndAlso Not ifcPortPickWindow.IsDisposed Then
                ifcPortPickWindow.Activate()
            Else
                ifcLibraryWindow.Activate()
            End If
            Return
        End If

        Try
            Dim sources As GeoObject.GeoObjectList = Me.GetCurrentSelectedObjects()
            If sources Is Nothing OrElse sources.Count = 0 Then
                MessageBox.Show(Me, DialogText.Get("1部品として書き出すソリッドを選択してください。複数のソリッドも1部品にできます。"), DialogText.Get("IFCライブラリ書き出し"))
                Return
            End If
            ' All selected objects become one component, and only the first object's stored
            ' definition is read.
            Dim solids As List(Of GeoObject.Solid) = Ifc.ComponentGeometry.CloneSolids(sources.Cast(Of GeoObject.IGeoObject)())
            Dim keepSource As GeoObject.IGeoObject = sources(0)
            Dim identity As Ifc.ComponentDefinition = Ifc.ComponentDefinition.Read(keepSource)
            If identity Is Nothing Then
                identity = New Ifc.ComponentDefinition()
            Else
                ' A copied ComponentDefinition carries the same identity. Keep it on the source object,
                ' but give the edited definition a new identity.
                For Each geoItem As GeoObject.IGeoObject In myFrame.Project.GetActiveModel()
                    If geoItem IsNot keepSource Then
                        Dim otherIdentity = Ifc.ComponentDefinition.Read(geoItem)
                        ' One match is enough. After NewIdentity the scan stops, and if no other
                        ' object shares the Id, the identity that was read is kept.
                        If otherIdentity IsNot Nothing AndAlso otherIdentity.Id = identity.Id Then
                            identity.NewIdentity()
                            Exit For
                        End If
                    End If
                Next
            End If
            Dim sourceProject As Project = myFrame.Project
            Dim sourceModel As Model = sourceProject.GetActiveModel()
            Dim sourceArray As GeoObject.IGeoObject() = sources.Cast(Of GeoObject.IGeoObject)().ToArray()
            Dim sourceStamp As String = Ifc.ComponentGeometry.Stamp(solids)

            ' Step 1: IFC definition window
            Dim dlg = New Ifc.ComponentExportForm(solids, identity, AddressOf ApplyParentSelections)
            ' The field is set before the dialog shows, so a repeated export command finds it.
            ifcLibraryWindow = dlg

            ShowIfcLibraryDialog(dlg, sourceProject, sourceModel, sourceArray, sourceStamp)

        Catch ex As Exception
            ' Any failure while reading the selection or running the dialogs is reported with its
            ' innermost exception message instead of propagating.
            MessageBox.Show(Me, ex.GetBaseException().Message, DialogText.Get("IFCライブラリ書き出し"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Private Sub ShowIfcLibraryDialog(dialog As Ifc.ComponentExportForm,
                                     sourceProject As Project,
                                     sourceModel As Model,
                                     sources As GeoObject.IGeoObject(),
                                     sourceStamp As String)
        Try
            ' Cleared before showing, so a result left on the form does not carry into this
            ' showing.
            dialog.DialogResult = DialogResult.None
            ' Only Retry with PortPickPending continues to port picking. Any other outcome ends
            ' the export, disposes the dialog and clears its field.
            If dialog.ShowDialog(Me) <> DialogResult.Retry OrElse Not dialog.PortPickPending Then
                dialog.Dispose()
                ifcLibraryWindow = Nothing
                Return
            End If
            ' On this path the definition dialog is not disposed and ifcLibraryWindow still refers
            ' to it, so ExportIfcLibrary treats the export as running while the port-pick form is
            ' open.
            Dim portAction As New Ifc.PortPickAction(sources, sourceModel)
            Dim portForm As New Ifc.PortPickForm(portAction)
            ifcPortPickWindow = portForm
            AddHandler portAction.Closed, Sub()
                                              ' The action is cleared from the frame only if it is
                                              ' still the active action for the same source, which
                                              ' leaves any different active action untouched.
                                              Dim workingAction = TryCast(myFrame.ActiveAction, Ifc.PortPickAction)
                                              If workingAction Is Nothing OrElse Not ReferenceEquals(workingAction.Source, portAction.Source) Then Return

                                              workingAction.ClearInputs()
                                              myFrame.SetAction(Nothing)
                                          End Sub
            myFrame.SetAction(portAction)

            Dim workArea As Rectangle = Screen.FromControl(Me).WorkingArea
            ' Same placement rule as the hole window: 30 pixels in from the right, 100 below the
            ' top, clamped into the working area.
            portForm.Location = New Point(
                Math.Max(workArea.Left, Math.Min(Me.Right - portForm.Width - 30, workArea.Right - portForm.Width)),
                Math.Max(workArea.Top, Math.Min(Me.Top + 100, workArea.Bottom - portForm.Height)))
            portForm.Show(Me)
        Catch
            ' On failure both windows are released and their fields are cleared before rethrowing,
            ' so the next export starts fresh and the caller's handler shows the message.
            If ifcPortPickWindow IsNot Nothing AndAlso Not ifcPortPickWindow.IsDisposed Then ifcPortPickWindow.Dispose()
            ifcPortPickWindow = Nothing
            dialog.Dispose()
            ifcLibraryWindow = Nothing
            Throw
        End Try
    End Sub
    Private Sub OpenLayerManager(sender As Object, e As EventArgs) Handles btn_LayerLest.Click
        If myFrame?.Project Is Nothing Then Return

        ' The dialog is modal and disposed on return.
        Using layerManagerDialog As New LayerManagerDialog(myFrame)
            layerManagerDialog.ShowDialog(Me)
        End Using

        ' The layer selector, line pattern and line width combos are reloaded and the view
        ' repainted, so they reflect whatever state the dialog left on the frame.
        SetLayer_Now()
        RefreshLinePatternCombo()
        RefreshLineWidthCombo()
        myFrame.ActiveView?.InvalidateAll()
    End Sub

    Private Function IsSheetMetalAllowed() As Boolean
        Dim session As LicenseSession = LicenseManager.CurrentSession
        ' True only for an active session on the STD or PRO plan.
        Return session.IsActive AndAlso
               (session.Plan = AppLicensePlan.STD OrElse session.Plan = AppLicensePlan.PRO)
    End Function

    Private Function EnsureSheetMetalLicense() As Boolean
        ' When the license check fails, button state is refreshed first, which can also escape a
        ' running command, and the message is shown only outside startup preview mode.
        If IsSheetMetalAllowed() Then Return True
        UpdateSheetMetalLicenseState()
        If Not startupPreviewMode Then
            MessageBox.Show(Me, DialogText.Get("板金機能はSTD・Proライセンスで使用できます。"),
                            DialogText.Get("ライセンス機能制限"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return False
    End Function

    Private Sub UpdateSheetMetalLicenseState()
        Dim allowed As Boolean = IsSheetMetalAllowed()
        ' All registered sheet-metal buttons follow the same allowed flag.
        For Each ribbonButton As KryptonRibbonGroupButton In sheetMetalButtons
            ribbonButton.Enabled = allowed
        Next
        If Not allowed Then
            ' When sheet metal is not allowed, a running sheet-metal command is escaped, and the
            ' window is hidden and then closed.
            Dim runningCommand As SheetMetalCommandAction = TryCast(myFrame?.ActiveAction, SheetMetalCommandAction)
            If runningCommand IsNot Nothing Then runningCommand.OnEscape()
            If sheetMetalWindow IsNot Nothing AndAlso Not sheetMetalWindow.IsDisposed Then
                sheetMetalWindow.Hide()
                sheetMetalWindow.Close()
            End If
        End If
    End Sub

    Private Sub InitializeSheetMetalRibbon()
        ' The tab is built once, and later calls return at once.
        If sheetMetalTab IsNot Nothing Then Return

        sheetMetalTab = New KryptonRibbonTab() With {
            .Text = RibbonText.Text("SheetMetal.Tab")
        }
        Dim setupGroup As KryptonRibbonGroup = AddSheetMetalGroup("Setup")
        Dim createGroup As KryptonRibbonGroup = AddSheetMetalGroup("Create")
        Dim editGroup As KryptonRibbonGroup = AddSheetMetalGroup("Edit")
        Dim unfoldGroup As KryptonRibbonGroup = AddSheetMetalGroup("Unfold")
        Dim inspectGroup As KryptonRibbonGroup = AddSheetMetalGroup("Inspect")
        Dim outputGroup As KryptonRibbonGroup = AddSheetMetalGroup("Output")

        AddSheetMetalButton(setupGroup, SheetMetalCommand.Setup, My.Resources.板金設定48, My.Resources.板金設定24)
        AddSheetMetalButton(setupGroup, SheetMetalCommand.ReliefTable, My.Resources.展開補正表48, My.Resources.展開補正表24)
        AddSheetMetalButton(setupGroup, SheetMetalCommand.Detect, My.Resources.板金として認識48, My.Resources.板金として認識24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.Base, My.Resources.基本板作成48, My.Resources.基本板作成24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.Flange, My.Resources.フランジ作成48, My.Resources.フランジ作成24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.Bend, My.Resources.線で曲げる48, My.Resources.線で曲げる24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.HemBend, My.Resources.ヘム曲げ48, My.Resources.ヘム曲げ24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.StepBend, My.Resources.段曲げ48, My.Resources.段曲げ24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.FlangeSeries, My.Resources.連続フランジ48, My.Resources.連続フランジ24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.Loft, My.Resources.板金ロフト48, My.Resources.板金ロフト24)
        AddSheetMetalButton(createGroup, SheetMetalCommand.Emboss, My.Resources.エンボス48, My.Resources.エンボス24)
        AddSheetMetalButton(editGroup, SheetMetalCommand.EditBend, My.Resources.曲げ編集48, My.Resources.曲げ編集24)
        AddSheetMetalButton(editGroup, SheetMetalCommand.BendManager, My.Resources.曲げ管理48, My.Resources.曲げ管理24)
        AddSheetMetalButton(editGroup, SheetMetalCommand.Cut, My.Resources.切れ目作成48, My.Resources.切れ目作成24)
        AddSheetMetalButton(editGroup, SheetMetalCommand.Relief, My.Resources.曲げ逃げ48, My.Resources.曲げ逃げ24)
        AddSheetMetalButton(editGroup, SheetMetalCommand.Corner, My.Resources.コーナー処理48, My.Resources.コーナー処理24)
        AddSheetMetalButton(unfoldGroup, SheetMetalCommand.Unfold, My.Resources.板金展開48, My.Resources.板金展開24)
        AddSheetMetalButton(unfoldGroup, SheetMetalCommand.Refold, My.Resources.板金再曲げ48, My.Resources.板金再曲げ24)
        AddSheetMetalButton(inspectGroup, SheetMetalCommand.Check, My.Resources.板金チェック48, My.Resources.板金チェック24)
        AddSheetMetalButton(outputGroup, SheetMetalCommand.CreatePattern, My.Resources.展開図作成48, My.Resources.展開図作成24)
        AddSheetMetalButton(outputGroup, SheetMetalCommand.ExportPattern, My.Resources.展開図出力48, My.Resources.展開図出力24)

        ' The tab is attached to the ribbon last, after every group and button is in place.
        KryptonRibbon1.RibbonTabs.Add(sheetMetalTab)
    End Sub

End Class
