' Event handlers that keep a sheet-metal operation form in step with its `sheetAction` object.
' `RefreshState` handles the action's `Changed` event (detached in `OnFormClosed`) and rewrites
' help text, labels, values, visibility and enablement from the action. While it runs, the shared
' `syncing` flag stops `NumberChanged` and `ChoiceChanged` from pushing those programmatic edits
' back through `SetNumber` and `SetChoice`. Closing during a calculation is two-step: the close is
' cancelled, `closeWhenIdle` is set, and `RefreshState` closes the form once the action is no
' longer busy. `closingFromAction` marks closes started by the action itself, so `OnEscape` is not
' sent back to it.
Imports System.Globalization
Imports RalveLin.Actions

Partial Public Class SheetMetalOperationForm
    Inherits Form

    ''' <summary>
    ''' Branch order matters. The third branch compares the command's enum value against
    ''' `BendTable`, so a command ordered at or after `BendTable` that the first two branches did
    ''' not match goes to the extended page. Only commands not caught there reach the later
    ''' branches. With no action, every `?.` comparison yields `Nothing`, which `If` treats as
    ''' false, so the result falls through to `LocalHelpPath`.
    ''' </summary>
    Private Function CurrentHelpPath() As String
        If sheetAction?.Command = SheetMetalCommand.BendTable Then
            ' Only an English UI gets the "en" page; any other language, French for example, gets
            ' "ja". An English bend-table request resolves to
            ' `BaseDirectory\Help\SheetMetal\bend-table.en.html`.
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "bend-table." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Loft Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "loft." & culture & ".html")
        ElseIf sheetAction IsNot Nothing AndAlso (sheetAction.Command >= SheetMetalCommand.BendTable OrElse
            (sheetAction.Command = SheetMetalCommand.Recognize AndAlso sheetAction.ChoiceValue("RecognitionMode") = 2)) Then
            ' Recognize in `RecognitionMode` 2 is routed here, so the later Recognize branch only
            ' sees modes other than 2.
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "extended." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Forming Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            ' `FormType` 4 and above (louver 4, draw 5 and 6, bridge 7 in `RefreshState`) share
            ' one page; lower form types use the forming page.
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal",
                If(sheetAction.ChoiceValue("FormType") >= 4, "louver-draw.", "forming.") & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Corner Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "advanced-edit." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Flatten Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "bend-relief." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Fit OrElse
            sheetAction?.Command = SheetMetalCommand.Adjust Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "direct-edit." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Split Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "rip." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Edit Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "edit-bend." & culture & ".html")
        ElseIf sheetAction?.Command = SheetMetalCommand.Recognize OrElse
            sheetAction?.Command = SheetMetalCommand.BasePlate OrElse
            sheetAction?.Command = SheetMetalCommand.Flange OrElse
            sheetAction?.Command = SheetMetalCommand.Bend Then
            Dim culture = If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
            ' Maps the command to a page prefix, with Recognize as the innermost default.
            Dim page = If(sheetAction.Command = SheetMetalCommand.Bend, "bend.",
                If(sheetAction.Command = SheetMetalCommand.Flange, "flange.",
                If(sheetAction.Command = SheetMetalCommand.BasePlate, "baseplate.", "recognize.")))
            ' `RecognitionMode` 1 replaces the recognize prefix; mode 2 never gets here because it
            ' matched the extended branch.
            If sheetAction.Command = SheetMetalCommand.Recognize AndAlso
                   sheetAction.ChoiceValue("RecognitionMode") = 1 Then page = "box-conversion."
            Return IO.Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", page & culture & ".html")
        End If
        Return LocalHelpPath()
    End Function

    ''' <summary>
    ''' `Handled` is set before the base call, so the help request is already marked consumed when
    ''' the `HelpRequested` event is raised.
    ''' </summary>
    Protected Overrides Sub OnHelpRequested(ByVal hevent As HelpEventArgs)
        ShowSheetMetalHelp()
        hevent.Handled = True
        MyBase.OnHelpRequested(hevent)
    End Sub

    Protected Overrides Sub OnHelpButtonClicked(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling stops WinForms from switching to its context-help cursor, so the title-bar
        ' help button opens the page directly.
        e.Cancel = True
        ShowSheetMetalHelp()
        MyBase.OnHelpButtonClicked(e)
    End Sub

    ''' <summary>
    ''' Returns `Nothing` when the user cancels. For format "dxf" the filter is "DXF (*.dxf)|*.dxf"
    ''' and the suggested name is "SheetMetal.dxf".
    ''' </summary>
    Private Function ChooseExportPath(format As String) As String
        Using dialog As New SaveFileDialog
            dialog.Filter = format.ToUpperInvariant & " (*." & format & ")|*." & format
            dialog.DefaultExt = format
            dialog.AddExtension = True
            dialog.OverwritePrompt = True
            dialog.FileName = "SheetMetal." & format
            Return If(dialog.ShowDialog(Me) = DialogResult.OK, dialog.FileName, Nothing)
        End Using
    End Function

    Private Sub RefreshState()
        ' The `syncing` guard also blocks re-entry if a control change raised during the update
        ' triggers another `Changed` notification.
        If IsDisposed OrElse sheetAction Is Nothing OrElse syncing Then Return
        syncing = True
        Try
            ' A row shows only if its key is one of the action's field keys and the action also
            ' reports it visible; value updates below need only the first condition.
            Dim visible = New HashSet(Of String)(sheetAction.FieldKeys)
            If sheetAction.Command = SheetMetalCommand.Corner Then
                ' The help key includes the numeric choice, e.g. `CornerType` 2 reads
                ' "Corner.Help.2". The current text is kept when no entry exists.
                HelpLabel.Text = ReadText("Corner.Help." & CStr(sheetAction.ChoiceValue("CornerType")), HelpLabel.Text)
            End If
            If sheetAction.Command = SheetMetalCommand.Split Then
                HelpLabel.Text = ReadText("Rip.Help." & CStr(sheetAction.ChoiceValue("RipType")), HelpLabel.Text)
            End If
            If sheetAction.Command = SheetMetalCommand.Loft Then
                ' Traces: `LoftKind` 0 gives Roll.Smooth.Help. With `FormingMode` 1, `LoftKind` 3
                ' gives RectRectLoft, 2 gives RoundedLoft and 1 gives SmoothLoft. `FormingMode` 0
                ' with `LoftKind` of 1 or more gives Roll.Loft.Help.
                Dim helpKey = If(sheetAction.ChoiceValue("LoftKind") = 0, "Roll.Smooth.Help",
                    If(sheetAction.ChoiceValue("FormingMode") = 1 AndAlso sheetAction.ChoiceValue("LoftKind") >= 1,
                    If(sheetAction.ChoiceValue("LoftKind") = 3, "Roll.RectRectLoft.Help",
                    If(sheetAction.ChoiceValue("LoftKind") = 2, "Roll.RoundedLoft.Help", "Roll.SmoothLoft.Help")), "Roll.Loft.Help"))
                ' Profile-sourced rolls in `RollMode` 0 override whatever key was chosen above.
                If sheetAction.ChoiceValue("RollMode") = 0 AndAlso sheetAction.ChoiceValue("ProfileSource") = 1 Then _
                    helpKey = "Roll.Profiles.Help"
                HelpLabel.Text = ReadText(helpKey, HelpLabel.Text)
            End If
            ' -1 for non-loft commands makes every later `sectionKind` test false.
            Dim sectionKind = If(sheetAction.Command = SheetMetalCommand.Loft,
                sheetAction.RollSectionKind, -1)
            ' `FormType` meanings used below: 4 louver, 5 and 6 draw (6 is also strip), 7 bridge.
            Dim louver = sheetAction.Command = SheetMetalCommand.Forming AndAlso sheetAction.ChoiceValue("FormType") = 4
            Dim draw = sheetAction.Command = SheetMetalCommand.Forming AndAlso
                (sheetAction.ChoiceValue("FormType") = 5 OrElse sheetAction.ChoiceValue("FormType") = 6)
            Dim bridge = sheetAction.Command = SheetMetalCommand.Forming AndAlso sheetAction.ChoiceValue("FormType") = 7
            Dim strip = draw AndAlso sheetAction.ChoiceValue("FormType") = 6
            If sheetAction.Command = SheetMetalCommand.Forming Then
                HelpLabel.Text = ReadText(
                    If(louver, "Louver.Help", If(draw, "Draw.Help", If(bridge, "Bridge.Help", "Command.Forming.Help"))), HelpLabel.Text)
            End If
            Dim box = sheetAction.Command = SheetMetalCommand.Recognize AndAlso sheetAction.ChoiceValue("RecognitionMode") = 1
            If sheetAction.Command = SheetMetalCommand.Recognize Then
                HelpLabel.Text = ReadText(
                    If(sheetAction.ChoiceValue("RecognitionMode") = 2, "ExistingBends.Help",
                    If(box, "Box.Help", "Command.Recognize.Help")), HelpLabel.Text)
                ' The base-face caption is reset to the plain label whenever box mode is off, so
                ' switching modes does not leave the box wording behind.
                BaseFaceLabel.Text = If(box, ReadText("Box.BaseFaceLabel.Text", labels("BaseFace")), labels("BaseFace"))
            End If
            ' Each row panel's `Tag` is its field key. Its children are found by name as key plus
            ' "Input", "Label" or "Count".
            For Each panel As TableLayoutPanel In FieldsPanel.Controls
                Dim key = CStr(panel.Tag)
                ' The bend-table format row is not among the action's fields, so its visibility
                ' depends only on the command.
                If key = "BendTableFormat" Then
                    panel.Visible = sheetAction.Command = SheetMetalCommand.BendTable
                    panel.Controls("BendTableFormatInput").Text = ReadText("BendTable.Format.Text", "")
                    panel.Controls("BendTableHelpLink").Text = ReadText("BendTable.HelpLink.Text", "")
                Else
                    panel.Visible = visible.Contains(key) AndAlso sheetAction.IsFieldVisible(key)
                    If visible.Contains(key) Then
                        Dim control As Control = panel.Controls(key & "Input")
                        Dim number = TryCast(control, NumericUpDown)
                        Dim choice = TryCast(control, ComboBox)
                        If number IsNot Nothing Then
                            ' Clamped because assigning a `NumericUpDown` value outside
                            ' `Minimum`..`Maximum` throws. With a range of 0–100, a display value
                            ' of 150 shows as 100.
                            number.Value = Math.Max(number.Minimum, Math.Min(number.Maximum, CDec(sheetAction.DisplayNumber(key))))
                            ' The default label gets a unit suffix only for length fields. The
                            ' specialised captions below always append the unit, and a later
                            ' matching rule overwrites an earlier one.
                            panel.Controls(key & "Label").Text = labels(key) & If(sheetAction.IsLength(key), " (" & sheetAction.UnitSymbol & ")", "")
                            If louver AndAlso (key = "Diameter" OrElse key = "Span") Then _
                                panel.Controls(key & "Label").Text = ReadText("Louver." & key & "Label.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If bridge AndAlso (key = "Diameter" OrElse key = "Span") Then _
                                panel.Controls(key & "Label").Text = ReadText("Bridge." & key & "Label.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If draw AndAlso key = "Diameter" Then _
                                panel.Controls(key & "Label").Text = ReadText(
                                    If(strip, "Draw.WidthLabel.Text", "Draw.DiameterLabel.Text"), labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If strip AndAlso (key = "Span" OrElse key = "CornerRadius") Then _
                                panel.Controls(key & "Label").Text = ReadText("Draw." & key & "Label.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If sheetAction.Command = SheetMetalCommand.Loft AndAlso sheetAction.ChoiceValue("LoftKind") > 0 AndAlso
                                (key = "BottomRadius" OrElse key = "TopRadius") Then _
                                panel.Controls(key & "Label").Text = ReadText("Loft." & key & "Label.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If sheetAction.Command = SheetMetalCommand.Loft AndAlso sectionKind = 1 AndAlso sheetAction.ChoiceValue("FormingMode") = 1 AndAlso key = "SeamGap" Then _
                                panel.Controls(key & "Label").Text = ReadText("SmoothLoft.SeamGapLabel.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            ' Runs after the `SmoothLoft` rule, so it can replace that caption.
                            ' With `SeamMode` 1, `sectionKind` 1 and `FormingMode` 1, both tests
                            ' fail and the `SmoothLoft` caption stays.
                            If sheetAction.Command = SheetMetalCommand.Loft AndAlso key = "SeamGap" Then
                                If sheetAction.ChoiceValue("SeamMode") = 1 AndAlso sectionKind > 0 AndAlso (sheetAction.ChoiceValue("FormingMode") = 0 OrElse sectionKind >= 2) Then
                                    panel.Controls(key & "Label").Text = ReadText("SpecifiedSeam.GapLabel.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                                ElseIf sectionKind >= 2 Then
                                    panel.Controls(key & "Label").Text = ReadText("RoundedLoft.SeamGapLabel.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                                End If
                            End If
                            ' Applies to every rect-rect loft or profile-sourced loft, whatever
                            ' the section kind.
                            If sheetAction.Command = SheetMetalCommand.Loft AndAlso (sheetAction.ChoiceValue("LoftKind") = 3 OrElse
                                sheetAction.ChoiceValue("ProfileSource") = 1) AndAlso key = "CornerRadius" Then
                                panel.Controls(key & "Label").Text = ReadText("RectRectLoft.CornerRadiusLabel.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            End If
                            If box AndAlso key = "Gap" Then _
                                panel.Controls(key & "Label").Text = ReadText("Box.GapLabel.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                            If key = "Length" AndAlso sheetAction.BendLengthFromOutline Then _
                                panel.Controls(key & "Label").Text = ReadText("EditBend.AutoLength.Text", labels(key)) & " (" & sheetAction.UnitSymbol & ")"
                        ElseIf choice IsNot Nothing Then
                            ' The choice value is used directly as the list index, so the two must
                            ' share numbering.
                            choice.SelectedIndex = sheetAction.ChoiceValue(key)
                        ElseIf TypeOf control Is TextBox Then
                            ' Any text-box field other than `LoftAccuracy` shows the bend list
                            ' text.
                            control.Text = If(key = "LoftAccuracy", sheetAction.LoftAccuracyText, sheetAction.BendListText)
                        ElseIf TypeOf control Is DataGridView Then
                            control.Enabled = Not sheetAction.IsBusy
                        Else
                            ' Any other control type is treated as a selection row with a
                            ' companion Count label.
                            Dim count = sheetAction.SelectionCount(key)
                            Dim label = panel.Controls(key & "Count")
                            ' A count of 3 with no "Selection.Text" entry shows "3", since the
                            ' fallback format is "{0}".
                            label.Text = If(count = 0, ReadText("NoSelection.Text", label.Text),
                                String.Format(CultureInfo.CurrentCulture, ReadText("Selection.Text", "{0}"), count))
                            If key = "SeamPoint" Then _
                                label.Text = ""
                            ' Settings scope 0 reads "Settings.BodyNotRequired.Text". Otherwise
                            ' the key ends in Select or Selected depending on the count.
                            If key = "Body" AndAlso sheetAction.Command = SheetMetalCommand.Settings Then _
                                label.Text = ReadText("Settings.Body" & If(sheetAction.ChoiceValue("SettingsScope") = 0, "NotRequired", If(count = 0, "Select", "Selected")) & ".Text", label.Text)
                        End If
                        control.Enabled = sheetAction.IsFieldEnabled(key)
                        ' For Recognize, thickness is editable only when idle and in
                        ' `ThicknessMode` 1, replacing the `IsFieldEnabled` result just set.
                        If key = "Thickness" AndAlso sheetAction.Command = SheetMetalCommand.Recognize Then _
                            control.Enabled = Not sheetAction.IsBusy AndAlso sheetAction.ChoiceValue("ThicknessMode") = 1
                    End If
                End If
            Next
            ApplyActionButton.Enabled = sheetAction.CanApply
            RangeStartPickButton.Enabled = visible.Contains("RangeStartPoint") AndAlso sheetAction.IsFieldEnabled("RangeStartPoint")
            RangeEndPickButton.Enabled = visible.Contains("RangeEndPoint") AndAlso sheetAction.IsFieldEnabled("RangeEndPoint")
            ' While busy, the close button becomes a cancel button, matching `CloseClicked`.
            CloseActionButton.Text = If(sheetAction.IsBusy, ReadText("Cancel.Text", closeCaption), closeCaption)
            StatusLabel.Text = sheetAction.Message
        Finally
            syncing = False
        End Try
        ' The diagram repaints after `syncing` is cleared, so painting sees the finished state.
        DiagramPicture.Invalidate()
        ' Completes a close deferred by `OnFormClosing`. This second `Close` is not cancelled
        ' there because the action is no longer busy.
        If closeWhenIdle AndAlso Not sheetAction.IsBusy Then Close()
    End Sub

    Private Sub PickClicked(sender As Object, e As EventArgs)
        ' Asks the action to start picking for that field, then hands focus to the owner window
        ' where the pick happens.
        sheetAction?.FocusField(CStr(DirectCast(sender, Control).Tag))
        Owner?.Activate()
    End Sub

    Private Sub NumberChanged(sender As Object, e As EventArgs)
        ' Ignores value changes made by `RefreshState` itself, which would otherwise send every
        ' displayed value back to the action.
        If syncing OrElse sheetAction Is Nothing Then Return
        Dim control = DirectCast(sender, NumericUpDown)
        sheetAction.SetNumber(CStr(control.Tag), Convert.ToDouble(control.Value))
    End Sub

    Private Sub DiagramFieldEntered(sender As Object, e As EventArgs)
        ' Records the field the diagram should depict, then forces a repaint.
        diagramField = CStr(DirectCast(sender, Control).Tag)
        DiagramPicture.Invalidate()
    End Sub

    Private Sub ChoiceChanged(sender As Object, e As EventArgs)
        If syncing OrElse sheetAction Is Nothing Then Return
        Dim control = DirectCast(sender, ComboBox)
        ' The diagram field is updated even when the change came from the user only, since
        ' `syncing` returns earlier.
        diagramField = CStr(control.Tag)
        sheetAction.SetChoice(CStr(control.Tag), control.SelectedIndex)
    End Sub

    Private Sub CloseClicked(sender As Object, e As EventArgs) Handles CloseActionButton.Click
        ' With no action, `IsBusy` yields `Nothing`, treated as false, so the form simply closes.
        If sheetAction?.IsBusy Then
            sheetAction.CancelCalculation()
            Return
        End If
        Close()
    End Sub

    Private Sub ActionClosed()
        ' Marks the close as started by the action, so `OnFormClosing` does not cancel it and
        ' `OnFormClosed` skips `OnEscape`.
        closingFromAction = True
        Close()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' A user close during a calculation becomes a cancel request; the form stays open until
        ' `RefreshState` sees the action idle.
        If Not closingFromAction AndAlso sheetAction?.IsBusy Then
            closeWhenIdle = True
            sheetAction.CancelCalculation()
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        If sheetAction IsNot Nothing Then
            ' Detaching the handlers and clearing the export-path callback stops the action from
            ' calling into a closed form.
            RemoveHandler sheetAction.Changed, AddressOf RefreshState
            RemoveHandler sheetAction.Closed, AddressOf ActionClosed
            sheetAction.ChooseExportPath = Nothing
            ' Only a user-initiated close sends escape to the action; an action-initiated close
            ' has already ended it.
            If Not closingFromAction Then sheetAction.OnEscape()
            sheetAction = Nothing
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub ResizeRows() Handles FieldsPanel.SizeChanged
        For Each panel As TableLayoutPanel In FieldsPanel.Controls
            ' Rows keep at least 280 pixels. At a client width of 400 and a 17-pixel scroll bar,
            ' each row becomes 379 pixels wide.
            panel.Width = Math.Max(280,
                FieldsPanel.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 4)
        Next
    End Sub

End Class
