' Builds the rows of a sheet-metal command form and then fits them to one command action. The
' constructor adds one TableLayoutPanel row per field key to FieldsPanel and wires each row's
' input to a handler chosen by its control type. Attach then does four things while syncing is
' set: it localizes captions, reorders rows, shows only the rows that the action lists, and
' reloads combo items and profile steps. After that it refreshes the form. Every lookup relies on
' the naming convention key & "Row", key & "Label" and key & "Input", with the key stored in the
' row's Tag.
Imports RalveLin.Actions
Imports RalveLin.SheetMetal
Imports RalveLin.UserInterface
Imports System.IO
Imports System.Resources

Partial Public Class SheetMetalOperationForm
    Inherits Form

    Private diagramField As String = ""
    ''' <summary>
    ''' Caption for each field key, after any command-specific override. It is filled in Attach, and
    ''' its keys are the row Tags.
    ''' </summary>
    Private ReadOnly labels As New Dictionary(Of String, String)
    ''' <summary>
    ''' Shared by all instances. ReadText resolves it against the current UI culture.
    ''' </summary>
    Private Shared ReadOnly resources As ResourceManager = New ResourceManager(GetType(SheetMetalOperationForm))

    ''' <summary>
    ''' AddFormingRows must run before the loop so that its rows get handlers. The bend-table row is
    ''' added after the loop, so its read-only text box gets no handler.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddFormingRows()
        AddHandler RangeStartPickButton.Click, AddressOf PickClicked
        AddHandler RangeEndPickButton.Click, AddressOf PickClicked
        ' Every child of FieldsPanel is cast to TableLayoutPanel, so any other control type added
        ' there would throw here.
        For Each row As TableLayoutPanel In FieldsPanel.Controls
            Dim key = CStr(row.Tag)
            ' Inputs that match none of the branches are left unwired. These are text boxes such
            ' as BendList and the profile DataGridView.
            Dim input = row.Controls(key & "Input")
            ' Pick buttons for Section1, Section2 and SeamPoint share PickClicked with the two
            ' range pick buttons.
            If TypeOf input Is Button Then
                AddHandler DirectCast(input, Button).Click, AddressOf PickClicked
            ElseIf TypeOf input Is NumericUpDown Then
                AddHandler DirectCast(input, NumericUpDown).ValueChanged, AddressOf NumberChanged
                ' Only numeric and combo inputs report focus to DiagramFieldEntered. Pick buttons
                ' do not.
                AddHandler input.Enter, AddressOf DiagramFieldEntered
            ElseIf TypeOf input Is ComboBox Then
                AddHandler DirectCast(input, ComboBox).SelectedIndexChanged, AddressOf ChoiceChanged
                AddHandler input.Enter, AddressOf DiagramFieldEntered
            End If
        Next

        AddBendTableExplanation()
    End Sub
    ''' <summary>
    ''' Three stacked cells: a caption, a read-only monospaced text box with no wrapping, and a help
    ''' link. Attach fills the caption through the same key &amp; "Label" convention as every other
    ''' row.
    ''' </summary>
    Private Sub AddBendTableExplanation()
        Dim formatRow = New TableLayoutPanel() With {
            .Name = "BendTableFormatRow",
            .Tag = "BendTableFormat",
            .Height = 166,
            .Width = 550,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0)
        }
        With formatRow
            ' The top and bottom rows are fixed at 28 px, so the text box gets the rest: 166 - 56
            ' = 110 px.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            .Controls.Add(New Label() With {
                .Name = "BendTableFormatLabel",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft
            }, 0, 0)
            .Controls.Add(New TextBox() With {
                .Name = "BendTableFormatInput",
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .WordWrap = False,
                .ScrollBars = ScrollBars.Horizontal,
                .BackColor = Color.White,
                .Font = New Font("Consolas", 9.0F)
            }, 0, 1)
            Dim helpLink As New LinkLabel() With {
                .Name = "BendTableHelpLink",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            ' The link ignores its event arguments and only opens the help page.
            AddHandler helpLink.LinkClicked,
            Sub()
                ShowSheetMetalHelp()
            End Sub
            .Controls.Add(helpLink, 0, 2)
        End With
        FieldsPanel.Controls.Add(formatRow)
    End Sub
    ''' <summary>
    ''' Every row is 34 px high and 550 px wide, with a 44/56 percent split between label and input.
    ''' The key decides which input control is created.
    ''' </summary>
    Private Sub AddFormingRows()
        For Each key In {"FormMode", "FormNumber", "FormType", "Diameter", "Height", "CrownRadius", "Span", "PilotDiameter", "FormHoleDiameter", "Rotation", "FormDirection", "TableOperation", "BendOperation", "BendNumber", "ParentNumber", "BendTableDisplay", "BendList", "RollMode", "ProfileSource", "Section1", "Section2", "LoftKind", "FormingMode", "CornerRadius", "LoftAccuracy", "BottomRadius", "TopRadius", "BottomWidth", "BottomDepth", "TopWidth", "TopDepth", "TopCornerRadius", "OffsetX", "OffsetY", "SeamMode", "SeamAngle", "SeamPoint", "SeamGap", "Segments", "MinimumRadius", "HoleClearance"}
            Dim row = New TableLayoutPanel() With {
                .Name = key & "Row",
                .Tag = key,
                .Height = 34,
                .Width = 550,
                .ColumnCount = 2,
                .Margin = New Padding(0)
            }
            With row
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44))
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 56))
                .Controls.Add(New Label() With {
                    .Name = key & "Label",
                    .Text = key,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft
                }, 0, 0)
                Dim input As Control
                ' DropDownList allows no free text, so a choice can only come from the items that
                ' Attach loads.
                If key = "FormMode" OrElse
                    key = "FormType" OrElse
                    key = "FormDirection" OrElse
                    key = "TableOperation" OrElse
                    key = "BendOperation" OrElse
                    key = "BendTableDisplay" OrElse
                    key = "RollMode" OrElse
                    key = "LoftKind" OrElse
                    key = "FormingMode" OrElse
                    key = "ProfileSource" OrElse
                    key = "SeamMode" Then
                    input = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
                ElseIf key = "Section1" OrElse
                    key = "Section2" OrElse
                    key = "SeamPoint" Then
                    ' Three-column variant: the column styles are replaced with a 44/29/27 split,
                    ' and the third cell holds a key & "Count" label next to the pick button.
                    .ColumnCount = 3
                    .ColumnStyles.Clear()
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44))
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 29))
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 27))
                    input = New Button()
                    .Controls.Add(New Label() With {
                        .Name = key & "Count",
                        .Text = "",
                        .Dock = DockStyle.Fill,
                        .TextAlign = ContentAlignment.MiddleLeft
                    }, 2, 0)
                ElseIf key = "BendList" OrElse key = "LoftAccuracy" Then
                    ' BendList is 150 px high with both scrollbars and no wrapping. LoftAccuracy
                    ' is 72 px high, wraps, and scrolls vertically.
                    .Height = If(key = "BendList", 150, 72)
                    input = New TextBox() With {
                        .Multiline = True,
                        .ReadOnly = True,
                        .ScrollBars = If(key = "LoftAccuracy", ScrollBars.Vertical, ScrollBars.Both),
                        .WordWrap = key = "LoftAccuracy"
                    }
                Else
                    ' Keys ending in "Number" (FormNumber, BendNumber, ParentNumber) and Segments
                    ' get 0 decimals, and the rest get 4. The minimum is -1000000 for the offsets,
                    ' -360 for Rotation and 0 otherwise. The maximum is always 1000000, so
                    ' Rotation spans -360 to 1000000.
                    input = New NumericUpDown() With {
                        .DecimalPlaces = If(key.EndsWith("Number", StringComparison.Ordinal) OrElse key = "Segments", 0, 4),
                        .Minimum = If(key = "OffsetX" OrElse key = "OffsetY", -1000000, If(key = "Rotation", -360, 0)),
                        .Maximum = 1000000
                    }
                    DirectCast(input, NumericUpDown).TextAlign = HorizontalAlignment.Right
                    ' SeamAngle needs its own bounds because the initializer gave it a minimum of
                    ' 0.
                    If key = "SeamAngle" Then
                        DirectCast(input, NumericUpDown).Minimum = -360
                        DirectCast(input, NumericUpDown).Maximum = 360
                    End If
                End If
                ' These names are what the constructor and Attach look the input up by.
                input.Name = key & "Input"
                input.Tag = key
                input.Dock = DockStyle.Fill
                .Controls.Add(input, 1, 0)
            End With
            FieldsPanel.Controls.Add(row)
        Next
        ' Profile table row: a 26 px caption above a grid with one Angle, Length and Radius row
        ' per step.
        Dim profileGridRow = New TableLayoutPanel() With {
            .Name = "ProfileStepsRow",
            .Tag = "ProfileSteps",
            .Width = 550,
            .Height = 230,
            .ColumnCount = 1,
            .RowCount = 2
        }
        With profileGridRow
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .Controls.Add(New Label() With {
                .Name = "ProfileStepsLabel",
                .Text = "Profile",
                .Dock = DockStyle.Fill
            }, 0, 0)
            Dim profileGrid = New DataGridView() With {
                .Name = "ProfileStepsInput",
                .Tag = "ProfileSteps",
                .Dock = DockStyle.Fill,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .AllowUserToAddRows = True,
                .AllowUserToDeleteRows = True,
                .RowHeadersWidth = 32,
                .BackgroundColor = Color.White
            }
            profileGrid.Columns.Add("Angle", "Angle")
            profileGrid.Columns.Add("Length", "Length")
            profileGrid.Columns.Add("Radius", "R")
            ' Sorting is disabled so that the displayed order stays the entry order, which is the
            ' order the steps are passed to SetProfileSteps.
            For Each column As DataGridViewColumn In profileGrid.Columns
                column.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            ' Both the end of an edit and a row deletion rebuild the whole step list from the
            ' grid.
            AddHandler profileGrid.CellEndEdit,
            Sub(grid, e)
                UpdateProfileSteps(profileGrid)
            End Sub
            AddHandler profileGrid.RowsRemoved,
            Sub(grid, e)
                UpdateProfileSteps(profileGrid)
            End Sub
            .Controls.Add(profileGrid, 0, 1)
        End With
        FieldsPanel.Controls.Add(profileGridRow)
    End Sub

    ''' <summary>
    ''' Ignored while syncing. That covers the Rows.Clear in Attach, which raises RowsRemoved. It
    ''' only applies to BendBase actions, and the empty new-row placeholder is skipped.
    ''' </summary>
    Private Sub UpdateProfileSteps(grid As DataGridView)
        If syncing OrElse sheetAction Is Nothing OrElse sheetAction.Command <> SheetMetalCommand.BendBase Then
            Return
        End If
        Dim steps = New List(Of SheetMetalProfileStep)
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then
                Continue For
            End If
            Dim angle, length, radius As Double
            ' Parsing uses the current culture. One blank or non-numeric cell anywhere rejects the
            ' whole table. For example, rows (90, 10, 1) and (90, blank, 1) send an empty array
            ' with False instead of one valid step.
            If Not Double.TryParse(Convert.ToString(row.Cells(0).Value), angle) OrElse
                Not Double.TryParse(Convert.ToString(row.Cells(1).Value), length) OrElse
                Not Double.TryParse(Convert.ToString(row.Cells(2).Value), radius) Then
                sheetAction.SetProfileSteps(Array.Empty(Of SheetMetalProfileStep), False)
                Return
            End If
            steps.Add(New SheetMetalProfileStep With {
                      .Angle = angle,
                      .Length = length,
                      .Radius = radius
                      })
        Next
        ' Reached only when every non-placeholder row parsed. The steps keep grid order and are
        ' flagged True.
        sheetAction.SetProfileSteps(steps, True)
    End Sub

    ''' <summary>
    ''' Gives the action its file-path callbacks and subscribes to its Changed and Closed events. It
    ''' then configures the rows with syncing set, so that handlers fired by clearing and filling
    ''' controls do nothing. The Finally restores syncing even if configuration throws, and only
    ''' then do RefreshState, ResizeRows and the diagram repaint run.
    ''' </summary>
    Public Sub Attach(ByVal action As SheetMetalCommandAction)
        sheetAction = action
        action.ChooseExportPath = AddressOf ChooseExportPath
        action.ChooseBendTablePath =
            Function()
                Using dialog As New OpenFileDialog
                    dialog.Filter = "CSV (*.csv)|*.csv"
                    dialog.CheckFileExists = True
                    ' Returns Nothing when the dialog is cancelled. A chosen file must already
                    ' exist.
                    Return If(dialog.ShowDialog(Me) = DialogResult.OK, dialog.FileName, Nothing)
                End Using
            End Function
        AddHandler action.Changed, AddressOf RefreshState
        AddHandler action.Closed, AddressOf ActionClosed
        syncing = True

        Try
            ' Scales the top layout row per command. For example, a 286 px row becomes 220 px for
            ' FlangeRangeCorrect and 164 px for any command outside the four listed.
            If action.Command = SheetMetalCommand.FlangeRangeCorrect Then
                LayoutRoot.RowStyles(0).Height *= 0.7692308F
            ElseIf action.Command <> SheetMetalCommand.Create AndAlso
                action.Command <> SheetMetalCommand.Hem AndAlso
                action.Command <> SheetMetalCommand.Flange AndAlso
                action.Command <> SheetMetalCommand.FlangeRangeCut Then
                LayoutRoot.RowStyles(0).Height *= 0.57342654F
            End If
            ' Title and help text are looked up by the enum name, for example "Command.Hem.Title".
            ' The current text is kept when no resource is found.
            Text = ReadText("Command." & action.Command.ToString & ".Title", Text)
            HelpLabel.Text = ReadText("Command." & action.Command.ToString & ".Help", HelpLabel.Text)
            ApplyActionButton.Text = ReadText("ApplyActionButton.Text", ApplyActionButton.Text)
            RangeStartPickButton.Text = ReadText("RangePointPick.Text", RangeStartPickButton.Text)
            RangeEndPickButton.Text = ReadText("RangePointPick.Text", RangeEndPickButton.Text)
            closeCaption = ReadText("CloseActionButton.Text", CloseActionButton.Text)

            ' A set, for fast membership checks in the row loop below.
            Dim fields As New HashSet(Of String)(action.FieldKeys)
            If action.Command = SheetMetalCommand.FormBase Then
                Dim formKeys = {"Body", "FormMode", "FormNumber", "FormType", "BaseFace", "Placement", "Diameter", "Height", "Radius", "CrownRadius", "Span", "CornerRadius", "PilotDiameter", "FormHoleDiameter", "Rotation", "FormDirection"}
                ' Walking the keys backwards and moving each one to index 0 leaves them at the top
                ' in listed order. For keys A, B: B goes to 0, then A goes to 0, giving A, B. Each
                ' listed key must have a row.
                For index = formKeys.Length - 1 To 0 Step -1
                    FieldsPanel.Controls.SetChildIndex(FieldsPanel.Controls(formKeys(index) & "Row"), 0)
                Next
            End If
            ' Applies to commands at or after FlangeRangeCorrect in enum order. Their rows follow
            ' FieldKeys order, and keys without a row are skipped.
            If action.Command >= SheetMetalCommand.FlangeRangeCorrect Then
                For Each key In Enumerable.Reverse(action.FieldKeys)
                    Dim row As Control = FieldsPanel.Controls(key & "Row")
                    If row IsNot Nothing Then
                        FieldsPanel.Controls.SetChildIndex(row, 0)
                    End If
                Next
            End If
            For Each row As TableLayoutPanel In FieldsPanel.Controls
                Dim key = CStr(row.Tag)
                Dim caption = row.Controls(key & "Label")
                ' The generic resource is read first. The command-specific overrides below each
                ' fall back to the value before them.
                labels(key) = ReadText(key & "Label.Text", caption.Text)
                If key = "Body" AndAlso action.Command = SheetMetalCommand.Create Then
                    labels(key) = ReadText("Settings.BodyLabel.Text", labels(key))
                End If
                If action.Command = SheetMetalCommand.RipCut AndAlso key = "Flanges" Then
                    labels(key) = ReadText("Rip.FlangesLabel.Text", labels(key))
                End If
                If key = "Placement" AndAlso action.Command = SheetMetalCommand.FormBase Then
                    labels(key) = ReadText("Form.PlacementLabel.Text", labels(key))
                End If
                If key = "Radius" AndAlso action.Command = SheetMetalCommand.FormBase Then
                    labels(key) = ReadText("Form.RadiusLabel.Text", labels(key))
                End If
                If key = "Placement" AndAlso action.Command = SheetMetalCommand.RollBase Then
                    labels(key) = ReadText("Roll.PlacementLabel.Text", labels(key))
                End If
                If key = "Height" AndAlso action.Command = SheetMetalCommand.LoftBase Then
                    labels(key) = ReadText("Profile.HeightLabel.Text", labels(key))
                End If
                If key = "Height" AndAlso action.Command = SheetMetalCommand.RollBase Then
                    labels(key) = ReadText("Roll.HeightLabel.Text", labels(key))
                End If
                caption.Text = labels(key)
                Dim pickButton = TryCast(row.Controls(key & "Input"), Button)
                If pickButton IsNot Nothing Then
                    pickButton.Text = ReadText("PickButton.Text", pickButton.Text)
                End If
                ' Captions are set on every row, but a row is shown only when the action lists its
                ' key and reports it visible.
                row.Visible = fields.Contains(key) AndAlso action.IsFieldVisible(key)
                If key = "ProfileSteps" AndAlso fields.Contains(key) Then
                    Dim grid = DirectCast(row.Controls(key & "Input"), DataGridView)
                    grid.Columns(0).HeaderText = ReadText("AngleLabel.Text", "Angle")
                    ' The length and radius headers carry the action's unit symbol, for example "R
                    ' (mm)".
                    grid.Columns(1).HeaderText = ReadText("ProfileLength.Text", "Length") & " (" & action.UnitSymbol & ")"
                    grid.Columns(2).HeaderText = "R (" & action.UnitSymbol & ")"
                    ' The grid is reloaded from the action's display steps while syncing
                    ' suppresses UpdateProfileSteps.
                    grid.Rows.Clear()
                    For Each [step] In action.DisplayProfileSteps
                        grid.Rows.Add([step].Angle, [step].Length, [step].Radius)
                    Next
                End If
                Dim choice = TryCast(row.Controls(key & "Input"), ComboBox)
                If fields.Contains(key) AndAlso choice IsNot Nothing Then
                    ' Items are rebuilt in ChoiceKeys order, so a combo index lines up with that
                    ' order. Each text is looked up as "SheetMetal.Choice." & key.
                    choice.Items.Clear()
                    For Each item In action.ChoiceKeys(key)
                        choice.Items.Add(StringTable.GetString("SheetMetal.Choice." & item))
                    Next
                End If
            Next
        Finally
            syncing = False
        End Try
        RefreshState()
        ResizeRows()
        DiagramPicture.Invalidate()
    End Sub
    ''' <summary>
    ''' A null or whitespace resource returns the fallback, so a missing translation keeps the
    ''' existing control text.
    ''' </summary>
    Private Shared Function ReadText(ByVal key As String, ByVal fallback As String) As String
        Dim value = resources.GetString(key, Globalization.CultureInfo.CurrentUICulture)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function
    Private Shared Function LocalHelpPath() As String
        ' English UI cultures get "en". Every other language gets "ja".
        Dim language = If(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en", "en", "ja")
        Return Path.Combine(AppContext.BaseDirectory, "Help", "SheetMetal", "index." & language & ".html")
    End Function
    ''' <summary>
    ''' Opens whatever CurrentHelpPath returns with the shell's default handler.
    ''' </summary>
    Private Sub ShowSheetMetalHelp()
        Dim helpPath = CurrentHelpPath()
        Try
            ' A missing file is turned into a FileNotFoundException, which is an IOException, so
            ' it ends in the same message as a failed launch.
            If Not File.Exists(helpPath) Then
                Throw New FileNotFoundException(helpPath)
            End If
            Process.Start(New ProcessStartInfo(helpPath) With {.UseShellExecute = True})
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ComponentModel.Win32Exception OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, ReadText("Help.OpenFailed", "Help could not be opened.") & Environment.NewLine & helpPath, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
End Class
