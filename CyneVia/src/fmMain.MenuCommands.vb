Imports RalveLin.UserInterface

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    ''' <summary>
    ''' Reads the licence file at start and refreshes it from the licence server (fmMain_Load).
    ''' </summary>
    Private ReadOnly _licManager As New LicenseManager()

    ''' <summary>
    ''' Brings the ribbon's enabled states up to date when the drawing screen is shown: licence
    ''' gated tabs, undo/redo, selection dependent buttons, layout/model commands and snaps.
    ''' </summary>
    Private Sub DisplayCmdOnRibbon()
        UpdateAnalysisLicenseState()
        UpdateSheetMetalLicenseState()
        UpdateUndoRedoButtonEnabled()
        UpdateEditButtonEnabled()
        UpdateLayoutModelingCommandEnabled()
        UpdateSnapButtonStates()
    End Sub

    ''' <summary>
    ''' Menu requests of the main window. L_CLOSE closes the pop-up menus that belong to it (the
    ''' quick layer list), so none is left open over the other screen.
    ''' </summary>
    Private Sub OzMenu(request As Integer)
        If request = L_CLOSE Then
            For Each popup In OwnedForms.OfType(Of fmLaySS)().ToArray()
                popup.Close()
            Next
        End If
    End Sub

    ''' <summary>
    ''' An analysis window that becomes visible while the licence no longer allows analysis is
    ''' hidden again. A window that is hidden (for example while it lets the user pick in the model
    ''' view) hands the keyboard to the drawing.
    ''' </summary>
    Private Sub OnAnalysisWindowVisibleChanged(sender As Object, e As EventArgs)
        Dim window = TryCast(sender, Form)
        If window Is Nothing OrElse window.IsDisposed Then Return
        If window.Visible Then
            If Not IsAnalysisAllowed() Then window.Hide()
        ElseIf DrawPanel.Visible Then
            CadCanvas1.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Runs a menu command id: the main window's own commands first, then the frame's. Nothing
    ''' runs when the command reports itself disabled.
    ''' </summary>
    Private Function TryExecuteMenuCommand(menuId As String) As Boolean
        Dim state As New CommandState()
        If OnUpdateCommand(menuId, state) Then
            Return state.Enabled AndAlso OnCommand(menuId)
        End If
        Dim handler = TryCast(myFrame, ICommandHandler)
        If handler Is Nothing Then Return False
        state = New CommandState()
        If handler.OnUpdateCommand(menuId, state) AndAlso Not state.Enabled Then Return False
        Return handler.OnCommand(menuId)
    End Function

    ''' <summary>
    ''' Runs an add-in button's command. Only one customization runs at a time (the Idle handler
    ''' disables every add-in button meanwhile); its result message or error is shown to the user.
    ''' </summary>
    Private Async Sub RunCustomization(command As Api.IAddinCommand)
        If customizationRunning OrElse customizationApi Is Nothing Then Return
        customizationRunning = True
        Try
            Dim result = Await command.ExecuteAsync(CType(customizationApi, Api.ICadApi), customizationCancellation.Token)
            If result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.Message) AndAlso Not IsDisposed Then
                MessageBox.Show(Me, result.Message, CustomText("カスタマイズ", "Customization"))
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            Automation.AddinCatalog.Log("Command: " & ex.ToString())
            If Not IsDisposed Then
                MessageBox.Show(Me, ex.Message, CustomText("カスタマイズ", "Customization"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally
            customizationRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' After a successful IFC library export: the exported definition is kept on the selected source
    ''' objects (one undo step), so the next export of the same part starts from it.
    ''' </summary>
    Private Sub ApplyParentSelections(definition As Ifc.ComponentDefinition)
        Dim sources As RalveLin.GeoObject.GeoObjectList = GetCurrentSelectedObjects()
        If definition Is Nothing OrElse sources Is Nothing OrElse myFrame?.Project Is Nothing Then Return
        Using myFrame.Project.Undo.UndoFrame
            For Each source As RalveLin.GeoObject.IGeoObject In sources
                definition.Save(source)
            Next
        End Using
    End Sub

End Class
