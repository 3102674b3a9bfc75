' Handles the view toolbar, ribbon and file-screen commands of the main form: projection
' direction, drawing plane, coordinate marks and perspective, the color and layer pickers,
' switching between drawing and file screens, closing a document, and the print page with its
' preview. Several handlers share form state. documentSessionActive decides which file-screen
' actions are offered, and printableViews is filled by ShowFilePrintPage and then indexed by
' RenderFilePrintPreview. Two flags, syncingPerspectiveToggleButton and the pair
' printPreviewRenderInProgress/printPreviewRefreshPending, stop handlers from re-entering
' themselves. Print options go from the print page into global settings before each render and are
' read back when the page opens.
Imports Krypton.Toolkit
Imports RalveLin
Imports RalveLin.UserInterface

Partial Public Class fmMain
    Inherits KryptonForm
    Implements IHoleEditorHost, RalveLin.UserInterface.ICommandHandler

    ''' <summary>
    ''' Each direction handler runs the projection command only if the canvas frame implements
    ''' ICommandHandler, but it always repaints, stores the command id in iso_button and copies the
    ''' item's image onto the split button, so the button shows the last chosen direction.
    ''' </summary>
    Private Sub ISO2_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ISO2_ToolStripMenuItem.Click
        Dim commandHandler = TryCast(Me.CadCanvas1.Frame, RalveLin.UserInterface.ICommandHandler)
        If commandHandler IsNot Nothing Then commandHandler.OnCommand("MenuId.Projection.Direction.Isometric2")
        Me.CadCanvas1.Invalidate()
        iso_button = "MenuId.Projection.Direction.Isometric2"
        ToolStripSplitButton1.Image = ISO2_ToolStripMenuItem.Image
    End Sub

    Private Sub ISO3_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ISO3_ToolStripMenuItem.Click
        Dim commandHandler = TryCast(Me.CadCanvas1.Frame, RalveLin.UserInterface.ICommandHandler)
        If commandHandler IsNot Nothing Then commandHandler.OnCommand("MenuId.Projection.Direction.Isometric3")
        Me.CadCanvas1.Invalidate()
        iso_button = "MenuId.Projection.Direction.Isometric3"
        ToolStripSplitButton1.Image = ISO3_ToolStripMenuItem.Image
    End Sub
    Private Sub ISO4_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ISO4_ToolStripMenuItem.Click
        Dim commandHandler = TryCast(Me.CadCanvas1.Frame, RalveLin.UserInterface.ICommandHandler)
        If commandHandler IsNot Nothing Then commandHandler.OnCommand("MenuId.Projection.Direction.Isometric4")
        Me.CadCanvas1.Invalidate()
        iso_button = "MenuId.Projection.Direction.Isometric4"
        ToolStripSplitButton1.Image = ISO4_ToolStripMenuItem.Image

    End Sub
    ''' <summary>
    ''' Same pattern as the isometric items, except that the split button takes the image of the
    ''' top-view menu item.
    ''' </summary>
    Private Sub WorkPlane_ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WorkPlane_ToolStripMenuItem.Click
        Dim commandHandler = TryCast(Me.CadCanvas1.Frame, RalveLin.UserInterface.ICommandHandler)
        If commandHandler IsNot Nothing Then commandHandler.OnCommand("MenuId.Projection.Direction.FromDrawingPlane")
        Me.CadCanvas1.Invalidate()
        iso_button = "MenuId.Projection.Direction.FromDrawingPlane"
        ToolStripSplitButton1.Image = TOP_ToolStripMenuItem.Image
    End Sub
    ''' <summary>
    ''' Checked is flipped here by hand, and ShowDrawingPlane follows the new state. With no active
    ''' projection, neither the check mark nor the plane changes, so the two cannot drift apart.
    ''' </summary>
    Private Sub WorkPlaneONOFF_Click(sender As Object, e As EventArgs) Handles WorkPlaneONOFF.Click
        HookWorkPlaneVisibilityChanged()
        Dim projection = GetActiveProjection()
        If projection IsNot Nothing Then
            If WorkPlaneONOFF.Checked Then
                WorkPlaneONOFF.Checked = False
                projection.ShowDrawingPlane = False
                myFrame.ActiveView.InvalidateAll()
            Else
                WorkPlaneONOFF.Checked = True
                projection.ShowDrawingPlane = True
                myFrame.ActiveView.InvalidateAll()
            End If
        End If
    End Sub
    Private Sub WCS_ON_OFF_Click(sender As Object, e As EventArgs) Handles WCS_ON_OFF.Click
        ' The setting is read with a default of True, so a missing key counts as shown and the
        ' first click hides the mark. The value is global, so it applies to every view.
        Dim showMark = Not RalveLin.Settings.GlobalSettings.GetBoolValue("Display.WorldCoordinateMark.Show", True)
        RalveLin.Settings.GlobalSettings.SetValue("Display.WorldCoordinateMark.Show", showMark)
        SyncUcsCommandButtons()
        RefreshCoordinateIconDisplay()
    End Sub
    Private Sub UCS_ON_OFF_Click(sender As Object, e As EventArgs) Handles UCS_ON_OFF.Click
        Dim projection = GetActiveProjection()
        ' The user mark can only be toggled while the active projection has a user coordinate
        ' system. Otherwise the buttons are only resynced, so they show the unchanged state.
        If projection Is Nothing OrElse Not projection.HasUserCoordinateSystem Then
            SyncUcsCommandButtons()
            Return
        End If

        Dim showMark = Not RalveLin.Settings.GlobalSettings.GetBoolValue("Display.UserCoordinateMark.Show", True)
        RalveLin.Settings.GlobalSettings.SetValue("Display.UserCoordinateMark.Show", showMark)
        SyncUcsCommandButtons()
        RefreshCoordinateIconDisplay()
    End Sub
    ''' <summary>
    ''' Both the frame's active view and the canvas are invalidated, and Refresh repaints the canvas
    ''' at once rather than waiting for the next paint message.
    ''' </summary>
    Private Sub RefreshCoordinateIconDisplay()
        If myFrame IsNot Nothing AndAlso myFrame.ActiveView IsNot Nothing Then
            myFrame.ActiveView.InvalidateAll()
        End If
        If CadCanvas1 IsNot Nothing Then
            CadCanvas1.Invalidate()
            CadCanvas1.Refresh()
        End If
    End Sub
    Private Sub InitializePerspectiveToggleButton()
        ' CheckOnClick makes the button flip its own Checked, which raises the CheckedChanged
        ' handler below.
        ISOMETO_ON_OFF.CheckOnClick = True
        ISOMETO_ON_OFF.ToolTipText = RibbonText.Text("Projection.Toggle")
        SyncPerspectiveToggleButton()
    End Sub
    ''' <summary>
    ''' The button is enabled only for a ModelView or AnimatedView, and checked only when that
    ''' view's projection is perspective. The flag is raised around the property writes so those
    ''' programmatic changes are ignored by the handler, and Finally clears it even if a write
    ''' throws.
    ''' </summary>
    Private Sub SyncPerspectiveToggleButton()
        Dim view = myFrame?.ActiveView
        Dim isModelView = TypeOf view Is RalveLin.ModelView OrElse TypeOf view Is RalveLin.AnimatedView

        syncingPerspectiveToggleButton = True
        Try
            ISOMETO_ON_OFF.Enabled = isModelView
            ' AndAlso short-circuits, so view.Projection is never read when the view is Nothing or
            ' of another type.
            ISOMETO_ON_OFF.Checked = isModelView AndAlso view.Projection IsNot Nothing AndAlso view.Projection.IsPerspective
        Finally
            syncingPerspectiveToggleButton = False
        End Try
    End Sub
    Private Sub PerspectiveToggleButton_CheckedChanged(sender As Object, e As EventArgs) Handles ISOMETO_ON_OFF.CheckedChanged
        ' Ignores CheckedChanged raised by SyncPerspectiveToggleButton itself, which would
        ' otherwise call back into this handler.
        If syncingPerspectiveToggleButton Then Return

        Dim view = myFrame?.ActiveView
        ' For any other view, or none, the click is undone by resyncing, which unchecks and
        ' disables the button.
        If Not (TypeOf view Is RalveLin.ModelView OrElse TypeOf view Is RalveLin.AnimatedView) Then
            SyncPerspectiveToggleButton()
            Return
        End If

        ' Finally resyncs from the view, so the button ends up showing the mode the view actually
        ' has, even when SetPerspectiveMode throws.
        Try
            If TypeOf view Is RalveLin.ModelView Then
                CType(view, RalveLin.ModelView).SetPerspectiveMode(ISOMETO_ON_OFF.Checked)
            Else
                CType(view, RalveLin.AnimatedView).SetPerspectiveMode(ISOMETO_ON_OFF.Checked)
            End If
        Finally
            SyncPerspectiveToggleButton()
        End Try

        CadCanvas1.Invalidate()
        CadCanvas1.Refresh()
    End Sub
    ''' <summary>
    ''' The dialog starts with COLOR_NO 0 and, when one exists, the project's current color. On OK,
    ''' the dialog's number and color go through GetStableIxroVelNumber, and the result is applied
    ''' together with the color.
    ''' </summary>
    Private Sub btn_color_Click(sender As Object, e As EventArgs) Handles btn_color.Click
        Dim ctlg As New IxroVel.JDColor()

        ctlg.BlackCK = True
        ctlg.ByLayerVisible = False
        ctlg.COLOR_NO = 0

        ' HookProjectColorList runs first. If hookedColorList or its Current entry is still
        ' Nothing afterwards, COLOR_BASE keeps the dialog's own default.
        HookProjectColorList()
        If hookedColorList IsNot Nothing AndAlso hookedColorList.Current IsNot Nothing Then
            ctlg.COLOR_BASE = hookedColorList.Current.Color
        End If

        Dim ret As DialogResult = ctlg.GET_Color(Me)
        If ret = DialogResult.OK Then
            Dim selectedColor As Color = ctlg.COLOR_BASE
            Dim selectedColorNumber As Integer = GetStableIxroVelNumber(ctlg.COLOR_NO, selectedColor)

            SetProjectCurrentColorFromDialogColor(selectedColorNumber, selectedColor)
        End If
    End Sub
    Private Sub ToolStripButton11_Click(sender As Object, e As EventArgs) Handles ToolStripButton11.Click
        ExecuteDocumentSave(True)
    End Sub
    ''' <summary>
    ''' Opens the layer popup under PicLayer, or above it when it would overflow the screen.
    ''' Example: working area 0–1040, control top at 900 and 30 high gives bottomLeft.Y 930, 110 px
    ''' below and 900 px above, so PrepareLayerList gets 900. If the form is then 400 high, 930+400
    ''' exceeds 1040, so Y becomes Max(0, 900−400) = 500.
    ''' </summary>
    Private Sub LayClick()
        Dim fm As New fmLaySS(Me)
        Dim topLeft = PicLayer.PointToScreen(Point.Empty)
        Dim bottomLeft = PicLayer.PointToScreen(New Point(0, PicLayer.Height))
        Dim screenBounds = Screen.FromControl(PicLayer).WorkingArea
        Dim availableBelow = Math.Max(0, screenBounds.Bottom - bottomLeft.Y)
        Dim availableAbove = Math.Max(0, topLeft.Y - screenBounds.Top)
        ' The larger free space is passed, never less than 1. fm.Width and fm.Height are read only
        ' after this call, for the placement checks below.
        fm.PrepareLayerList(Math.Max(1, Math.Max(availableBelow, availableAbove)))
        fm.StartPosition = FormStartPosition.Manual
        fm.ShowInTaskbar = False
        ' Shifts left just enough to stay inside the right edge, but never past the working area's
        ' left edge.
        If bottomLeft.X + fm.Width > screenBounds.Right Then bottomLeft.X = Math.Max(screenBounds.Left, screenBounds.Right - fm.Width)
        If bottomLeft.Y + fm.Height > screenBounds.Bottom Then bottomLeft.Y = Math.Max(screenBounds.Top, topLeft.Y - fm.Height)
        fm.Location = bottomLeft
        ' Show(Me) makes the popup an owned, modeless window. Together with ShowInTaskbar False,
        ' it stays with the main form and gets no taskbar entry.
        fm.Show(Me)
    End Sub
    Private Sub yazict_Click(sender As Object, e As EventArgs) Handles yazict.Click
        LayClick()
    End Sub

    Private Sub LAY_LA1_Click(sender As Object, e As EventArgs) Handles LAY_LA1.Click
        LayClick()
    End Sub
    'Ribbon画面
    Private Sub KryptonRibbon1_SelectedTabChanged(sender As Object, e As EventArgs) Handles KryptonRibbon1.SelectedTabChanged
        ' The first ribbon tab switches to the file screen only while MdGlobal.G_LOAD_VIEW is set.
        If MdGlobal.G_LOAD_VIEW Then
            If KryptonRibbon1.SelectedTab Is KryptonRibbon1.RibbonTabs(0) Then
                ShowFileScreen()
            End If
        End If
    End Sub

    Private Sub btn_back_Click(sender As Object, e As EventArgs) Handles btn_back.Click
        ' There is no drawing to return to without an active session. ShowFileScreen also hides
        ' this button in that case.
        If documentSessionActive Then
            ShowDrawingScreen()
        End If
    End Sub

    ''' <summary>
    ''' Hides the drawing panel and the ribbon and shows FIlePanel. The back, save and close buttons
    ''' follow documentSessionActive, and MENU_TYPE 1 records that the file screen is showing.
    ''' </summary>
    Private Sub ShowFileScreen()
        btn_back.Visible = documentSessionActive
        Button3.Enabled = documentSessionActive
        Button4.Enabled = documentSessionActive
        Button5.Enabled = documentSessionActive
        DrawPanel.Visible = False
        KryptonRibbon1.Visible = False

        ShowFileHomePage()

        FIlePanel.Visible = True
        FIlePanel.BringToFront()
        FIlePanel.Refresh()
        MENU_TYPE = 1
    End Sub

    Private Sub btn_home_Click(sender As Object, e As EventArgs) Handles btn_home.Click
        ShowFileHomePage()
    End Sub

    Private Sub btn_help_Click(sender As Object, e As EventArgs) Handles btn_help.Click
        ' UseShellExecute True is needed for the shell to open a URL in the default browser. If
        ' that fails, the warning repeats the URL and the exception message so the user can open
        ' it by hand.
        Dim url = RibbonText.Text("Site.HelpUrl")
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("ヘルプサイトを開けませんでした。ブラウザで次のURLを開いてください。") & Environment.NewLine & url & Environment.NewLine & ex.Message, "CyneVia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btn_support_Click(sender As Object, e As EventArgs) Handles btn_support.Click
        ' Same pattern as help, but the address is a constant here.
        Const url As String = "https://ixmelix.example/"
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("コミュニティサイトを開けませんでした。ブラウザで次のURLを開いてください。") & Environment.NewLine & url & Environment.NewLine & ex.Message, "CyneVia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    Private Sub btn_about_Click(sender As Object, e As EventArgs) Handles btn_about.Click
        ' Same pattern, with the address taken from RibbonText.
        Dim url = RibbonText.Text("Site.ProductUrl")
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("CyneViaサイトを開けませんでした。ブラウザで次のURLを開いてください。") & Environment.NewLine & url & Environment.NewLine & ex.Message, "CyneVia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The home view is created on first use and again if it was disposed. It stays hidden while
    ''' its bounds and recent-file list are updated, then is shown on top.
    ''' LoadRecentDocumentPreviewAsync is passed as the loader for previews.
    ''' </summary>
    Private Sub ShowFileHomePage()
        If SplitContainer3 Is Nothing Then Return

        If fileHomeView Is Nothing OrElse fileHomeView.IsDisposed Then
            fileHomeView = New FileHomeView() With {.Dock = DockStyle.Fill, .Visible = False}
            AddHandler fileHomeView.FileOpenRequested, AddressOf OnFileHomeOpenRequested
            SplitContainer3.Panel2.Controls.Add(fileHomeView)
        End If

        fileHomeView.Visible = False
        fileHomeView.Bounds = SplitContainer3.Panel2.ClientRectangle
        fileHomeView.ShowRecentFiles(GetRecentDocumentPaths(), AddressOf LoadRecentDocumentPreviewAsync)
        fileHomeView.Visible = True
        fileHomeView.BringToFront()
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ShowFilePrintPage()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Button3 and ToolStripButton11 pass True to ExecuteDocumentSave, while this button passes
        ' False.
        ExecuteDocumentSave(False)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ExecuteDocumentSave(True)
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        CloseCurrentDocumentToStartScreen()
    End Sub

    ''' <summary>
    ''' Returns False only when SaveModified returns False, and then leaves the session untouched.
    ''' Otherwise it records the closed file in the recent list, swaps in a fresh simple project and
    ''' shows the file screen. Without a session, it only shows the file screen and returns True.
    ''' </summary>
    Private Function CloseCurrentDocumentToStartScreen() As Boolean
        If Not documentSessionActive Then
            ShowFileScreen()
            Return True
        End If

        Dim project = If(myFrame Is Nothing, Nothing, myFrame.Project)
        If project IsNot Nothing Then
            If Not project.SaveModified() Then Return False
            ' Falls back to currentDocumentFilePath when the project has no file name. A path is
            ' added to the recent list only if the file still exists.
            Dim closedDocumentPath = NormalizeDocumentFilePath(project.FileName)
            If String.IsNullOrWhiteSpace(closedDocumentPath) Then
                closedDocumentPath = NormalizeDocumentFilePath(currentDocumentFilePath)
            End If
            If Not String.IsNullOrWhiteSpace(closedDocumentPath) AndAlso IO.File.Exists(closedDocumentPath) Then
                MRUFiles.AddPath(closedDocumentPath, GetRecentDocumentFileType(closedDocumentPath))
            End If
        End If

        ' The session flag and printableViews are cleared before the new project is installed, so
        ' the print page cannot list views of the closed document.
        documentSessionActive = False
        currentDocumentFilePath = Nothing
        printableViews.Clear()
        projectB = RalveLin.Project.CreateSimpleProject()
        ' Model 0 is made active on the new project before it is given to the frame. The hooks and
        ' combo boxes are refreshed afterwards, against the new project.
        projectB.SetActiveModel(0)
        If myFrame IsNot Nothing Then myFrame.Project = projectB
        EnsureDefaultColorBlack()
        HookSelectObjectChanged()

        RefreshLinePatternCombo()
        RefreshLineWidthCombo()
        RefreshColorCombo()
        UpdateDocumentTitle()
        ShowFileScreen()
        Return True
    End Function

    ''' <summary>
    ''' Builds the print page on first use and wires its preview, print and printer-properties
    ''' events. Every call rebuilds printableViews from the frame's views, and only during a
    ''' session.
    ''' </summary>
    Private Sub ShowFilePrintPage()
        If SplitContainer3 Is Nothing Then Return

        If filePrintView Is Nothing OrElse filePrintView.IsDisposed Then
            filePrintView = New FilePrintView() With {.Dock = DockStyle.Fill}
            AddHandler filePrintView.PreviewRefreshRequested, AddressOf OnFilePrintPreviewRequested
            AddHandler filePrintView.PrintRequested, AddressOf OnFilePrintRequested
            AddHandler filePrintView.PrinterPropertiesRequested, AddressOf OnFilePrintPrinterPropertiesRequested
            SplitContainer3.Panel2.Controls.Add(filePrintView)
        End If

        If fileHomeView IsNot Nothing Then fileHomeView.Hide()
        filePrintView.BringToFront()
        filePrintView.Visible = True

        printableViews.Clear()
        If documentSessionActive AndAlso myFrame IsNot Nothing AndAlso myFrame.AllViews IsNot Nothing Then
            For Each view As RalveLin.IView In myFrame.AllViews
                ' Only model and layout views can be printed. Example: views [ModelView A,
                ' AnimatedView B, LayoutView C] with C active give printableViews [A, C] and a
                ' selected index of 1.
                If TypeOf view Is RalveLin.ModelView OrElse TypeOf view Is RalveLin.LayoutView Then
                    printableViews.Add(view)
                End If
            Next
        End If

        Dim selectedIndex = 0
        If myFrame IsNot Nothing AndAlso myFrame.ActiveView IsNot Nothing Then
            Dim activeIndex = printableViews.FindIndex(Function(view) ReferenceEquals(view, myFrame.ActiveView))
            If activeIndex >= 0 Then selectedIndex = activeIndex
        End If

        ' PrintingMode 1 means GDI output; any other value, including the default 0, does not.
        Dim useGdiOutput = RalveLin.Settings.GlobalSettings.GetIntValue("Printing.PrintingMode", 0) = 1
        Dim colorOutputMode = RalveLin.Settings.GlobalSettings.GetIntValue("Printing.ColorMode", 0)
        Dim useGdiShading = RalveLin.Settings.GlobalSettings.GetBoolValue("Printing.GDIShading", False)
        Dim useGdiBitmap = RalveLin.Settings.GlobalSettings.GetBoolValue("Printing.GDIBitmap", False)
        Dim useZOrder = RalveLin.Settings.GlobalSettings.GetBoolValue("Printing.UseZOrder", False)
        ' Configure runs even with an empty list. The early Return below then keeps
        ' printableViews(0) from being indexed.
        filePrintView.Configure(printableViews.Select(AddressOf GetPrintableViewDisplayName), selectedIndex, useGdiOutput, colorOutputMode, useGdiShading, useGdiBitmap, useZOrder)

        If printableViews.Count = 0 Then
            filePrintView.SetPreviewImage(Nothing)
            filePrintView.SetStatus(DialogText.Get("印刷する図面を新規作成するか、ファイルを開いてください。"))
            Return
        End If

        ' A layout brings its own paper size, which is selected on the page.
        Dim selectedLayoutView = TryCast(printableViews(selectedIndex), RalveLin.LayoutView)
        If selectedLayoutView IsNot Nothing Then
            filePrintView.SelectPaperSize(selectedLayoutView.Layout.PaperWidth, selectedLayoutView.Layout.PaperHeight)
        End If
    End Sub

    ''' <summary>
    ''' Example: model "Part" with view "Front" gives "Part（Front）", and a view named "part" gives
    ''' just "Part". If(...) replaces only Nothing, so an empty or whitespace view name under an
    ''' unnamed model is returned as it is.
    ''' </summary>
    Private Shared Function GetPrintableViewDisplayName(view As RalveLin.IView) As String
        Dim modelView = TryCast(view, RalveLin.ModelView)
        If modelView IsNot Nothing Then
            Dim modelName = modelView.Model?.Name
            Dim viewName = modelView.Name
            If String.IsNullOrWhiteSpace(modelName) Then Return If(viewName, DialogText.Get("モデル"))
            If String.IsNullOrWhiteSpace(viewName) OrElse String.Equals(modelName, viewName, StringComparison.OrdinalIgnoreCase) Then
                Return modelName
            End If

            Return modelName & "（" & viewName & "）"
        End If

        Dim layoutView = TryCast(view, RalveLin.LayoutView)
        If layoutView IsNot Nothing Then
            Return layoutView.Layout.Name
        End If

        Return If(view?.Name, DialogText.Get("ビュー"))
    End Function

    Private Sub OnFilePrintPreviewRequested(sender As Object, e As EventArgs)
        ' A request that arrives while a render is running only sets the pending flag. The running
        ' loop then renders once more, so any number of such requests collapse into one extra
        ' render.
        If printPreviewRenderInProgress Then
            printPreviewRefreshPending = True
            Return
        End If

        If filePrintView Is Nothing OrElse filePrintView.IsDisposed Then Return

        Do
            printPreviewRefreshPending = False
            printPreviewRenderInProgress = True
            Try
                RenderFilePrintPreview()
            Finally
                printPreviewRenderInProgress = False
            End Try
        Loop While printPreviewRefreshPending AndAlso filePrintView IsNot Nothing AndAlso Not filePrintView.IsDisposed AndAlso filePrintView.Visible
    End Sub

    ''' <summary>
    ''' Checks the page's selected index against printableViews. For a layout view, scale and paper
    ''' choice are disabled and the paper is forced to the layout's size. The status-bar progress is
    ''' always cleared in Finally.
    ''' </summary>
    Private Sub RenderFilePrintPreview()
        Dim selectedIndex = filePrintView.SelectedViewIndex
        If selectedIndex < 0 OrElse selectedIndex >= printableViews.Count Then
            filePrintView.SetPreviewImage(Nothing)
            filePrintView.SetStatus(DialogText.Get("出力ビューを選択してください。"))
            Return
        End If

        Dim view = printableViews(selectedIndex)
        Dim layoutView = TryCast(view, RalveLin.LayoutView)
        filePrintView.SetScaleAvailable(layoutView Is Nothing)
        If layoutView IsNot Nothing Then
            filePrintView.SelectPaperSize(layoutView.Layout.PaperWidth, layoutView.Layout.PaperHeight)
        End If
        filePrintView.SetPaperSizeAvailable(layoutView Is Nothing)

        Dim selectedPaper = filePrintView.SelectedPaperSize
        If selectedPaper Is Nothing Then
            filePrintView.SetPreviewImage(Nothing)
            filePrintView.SetStatus(DialogText.Get("ページサイズを選択してください。"))
            Return
        End If

        filePrintView.SetBusy(True, DialogText.Get("印刷プレビューを作成しています…"))
        ShowStatusProgress(True, 0, DialogText.Get("印刷プレビュー作成中"))
        Try
            ' Writes the page's options into global settings before rendering, so the render uses
            ' exactly what the page shows.
            ApplyFilePrintOutputSettings()
            Dim previewSize = filePrintView.PreviewPixelSize
            Dim modelView = TryCast(view, RalveLin.ModelView)
            Dim preview As Image
            ' Model views take the supersampled path. Every other view goes through
            ' CreatePrintableViewBitmap, which applies the content offset for layouts.
            If modelView IsNot Nothing Then
                preview = CreateSupersampledModelPrintPreviewBitmap(modelView, previewSize, selectedPaper, filePrintView.ScaleDenominator, filePrintView.PreviewOffsetMillimeters)
            Else
                preview = CreatePrintableViewBitmap(view, previewSize, selectedPaper, filePrintView.ScaleDenominator, filePrintView.PreviewOffsetMillimeters)
            End If
            filePrintView.SetPreviewImage(preview)
            Dim printerNotice = GetSelectedPrinterPaperNotice(selectedPaper)
            ' Printing is allowed only when there is no printer notice. Otherwise the notice
            ' replaces the scale warning in the status.
            filePrintView.SetPrintAvailable(String.IsNullOrEmpty(printerNotice))
            filePrintView.SetBusy(False)
            filePrintView.SetStatus(If(String.IsNullOrEmpty(printerNotice), GetModelPrintScaleNotice(view, selectedPaper, filePrintView.ScaleDenominator), printerNotice))
        Catch ex As Exception
            ' The full exception goes to Trace, while the page shows only its message and leaves
            ' busy state.
            Trace.WriteLine("[IxviTo Print Preview] " & ex.ToString())
            filePrintView.SetPreviewImage(Nothing)
            filePrintView.SetBusy(False)
            filePrintView.SetStatus(DialogText.Get("印刷プレビューを作成できませんでした。") & Environment.NewLine & ex.Message)
        Finally
            ShowStatusProgress(False, 0, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string whenever no warning applies: the view is not a model view, the model
    ''' is empty, there is no paper, the scale is not positive, the projection is missing or
    ''' perspective, the bounds are empty, or the drawing fits. Otherwise it names the next standard
    ''' scale that would fit.
    ''' </summary>
    Private Function GetModelPrintScaleNotice(view As RalveLin.IView, paper As FilePrintView.PrintPaperSizeChoice, scaleDenominator As Double) As String
        Dim modelView = TryCast(view, RalveLin.ModelView)
        If modelView?.Model Is Nothing OrElse modelView.Model.Count = 0 OrElse paper Is Nothing OrElse scaleDenominator <= 0 Then Return String.Empty
        Dim projection = modelView.Projection?.Clone()
        If projection Is Nothing OrElse projection.IsPerspective Then Return String.Empty

        Dim modelBounds = modelView.GetModelPreviewExtent()
        If modelBounds.IsEmpty OrElse modelBounds.Width <= 0 OrElse modelBounds.Height <= 0 Then Return String.Empty
        Dim printable = GetSelectedPrinterPrintableAreaMillimeters(paper)
        ' Max(1.0, …) keeps a zero printable area from causing a division by zero.
        Dim printableWidth = Math.Max(1.0, CDbl(printable.Width))
        Dim printableHeight = Math.Max(1.0, CDbl(printable.Height))
        ' Example: bounds 800×300 on a 190×277 area give Max(4.21, 1.08) = 4.21. At 1:2 this
        ' exceeds 2.0002, so a warning is given.
        Dim requiredScale = Math.Max(modelBounds.Width / printableWidth, modelBounds.Height / printableHeight)
        ' The 1.0001 factor keeps an exact fit from being flagged through rounding.
        If requiredScale <= scaleDenominator * 1.0001 Then Return String.Empty
        Dim suggestedScale = requiredScale
        ' Picks the first list value at or above the required scale, so 4.21 suggests 5. Above
        ' 100, the raw required scale is suggested.
        For Each choice In {1.0, 2.0, 5.0, 10.0, 20.0, 50.0, 100.0}
            If choice >= requiredScale Then
                suggestedScale = choice
                Exit For
            End If
        Next

        Return String.Format(
            Globalization.CultureInfo.CurrentCulture,
            DialogText.Get("1:{0:g}では図面が用紙範囲を超えるため、用紙外は印刷されません。全体印刷は「用紙に合わせる」または1:{1:g}以上を選択してください。"),
            scaleDenominator,
            suggestedScale)
    End Function

    Private Sub ApplyFilePrintOutputSettings()
        If filePrintView Is Nothing Then Return
        ' The page-metrics pair is cleared every time the settings are written, so nothing derived
        ' under earlier settings carries over.
        printPageMetricsKey = Nothing
        printPageMetrics = Nothing
        ' These keys match the ones ShowFilePrintPage reads, so the choices come back the next
        ' time the page opens. UseDisplayOrder is stored as Printing.UseZOrder.
        RalveLin.Settings.GlobalSettings.SetValue("Printing.PrintingMode", If(filePrintView.UseGdiOutput, 1, 0))
        RalveLin.Settings.GlobalSettings.SetValue("Printing.ColorMode", filePrintView.ColorOutputMode)
        RalveLin.Settings.GlobalSettings.SetValue("Printing.GDIShading", filePrintView.UseGdiShading)
        RalveLin.Settings.GlobalSettings.SetValue("Printing.GDIBitmap", filePrintView.UseGdiBitmap)
        RalveLin.Settings.GlobalSettings.SetValue("Printing.UseZOrder", filePrintView.UseDisplayOrder)
    End Sub

    ''' <summary>
    ''' A missing offset defaults to a zero PointF, meaning no shift. Any view that is neither a
    ''' model view nor a layout view throws NotSupportedException.
    ''' </summary>
    Private Function CreatePrintableViewBitmap(view As RalveLin.IView, requestedSize As Size, paper As FilePrintView.PrintPaperSizeChoice, scaleDenominator As Double, Optional contentOffsetMillimeters As PointF = Nothing) As Image
        Dim modelView = TryCast(view, RalveLin.ModelView)
        If modelView IsNot Nothing Then Return CreateModelPrintBitmap(modelView, requestedSize, paper, scaleDenominator, contentOffsetMillimeters)

        Dim layoutView = TryCast(view, RalveLin.LayoutView)
        If layoutView Is Nothing Then Throw New NotSupportedException(DialogText.Get("このビューは印刷できません。"))
        Return ApplyPrintContentOffset(CreateLayoutPrintPreviewBitmap(layoutView, requestedSize, paper), paper, contentOffsetMillimeters)
    End Function

    ''' <summary>
    ''' Takes ownership of pageImage. When both offsets are under 0.0001 mm it is returned
    ''' unchanged; otherwise it is disposed and a new bitmap is returned, so callers must not use
    ''' the original afterwards.
    ''' </summary>
    Private Shared Function ApplyPrintContentOffset(pageImage As Image, paper As FilePrintView.PrintPaperSizeChoice, offsetMillimeters As PointF) As Image
        If pageImage Is Nothing OrElse (Math.Abs(offsetMillimeters.X) < 0.0001F AndAlso Math.Abs(offsetMillimeters.Y) < 0.0001F) Then
            Return pageImage
        End If

        Dim result As New Bitmap(pageImage.Width, pageImage.Height)
        Try
            ' Millimeters become pixels in proportion to the paper size. Example: a 1000 px image
            ' of 200 mm paper with a 5 mm X offset shifts the content by 25 px. The uncovered
            ' strip stays white, and content pushed past the edge is clipped.
            Dim offsetX = CInt(offsetMillimeters.X * pageImage.Width / paper.WidthMillimeters)
            Dim offsetY = CInt(offsetMillimeters.Y * pageImage.Height / paper.HeightMillimeters)
            Using pageGraphics = Graphics.FromImage(result)
                pageGraphics.Clear(Color.White)
                pageGraphics.DrawImageUnscaled(pageImage, offsetX, offsetY)
            End Using
            pageImage.Dispose()
            Return result
        Catch
            ' On failure both bitmaps are disposed before rethrowing, since the caller receives
            ' neither.
            result.Dispose()
            pageImage.Dispose()
            Throw
        End Try
    End Function

End Class
