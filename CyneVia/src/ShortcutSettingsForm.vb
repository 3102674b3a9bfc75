''' <summary>ショートカット登録画面です。コマンドを選び、キーを割り当てます。</summary>
Public Class ShortcutSettingsForm
    Implements IMessageFilter

    ''' <summary>
    ''' Win32 message numbers the capture filter reacts to: key down, system key down (Alt
    ''' combinations and F10), and extended mouse button down.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const WM_XBUTTONDOWN As Integer = &H20B

    ''' <summary>
    ''' Command catalog supplied by the caller. It is used for the tree, for name lookups and for
    ''' reading imported files.
    ''' </summary>
    Private commands As New List(Of ShortcutCommand)
    ''' <summary>
    ''' Profile being edited. Every change goes here, and the caller only receives it through
    ''' saveProfile when OK is pressed.
    ''' </summary>
    Private working As New ShortcutProfile
    Private saveProfile As Action(Of ShortcutProfile)
    ''' <summary>
    ''' True while the message filter is installed and waiting for a key.
    ''' </summary>
    Private capturing As Boolean
    ''' <summary>
    ''' Set while controls are changed from code, so UpdateAssignment and AssignmentSelected ignore
    ''' the events this raises.
    ''' </summary>
    Private updating As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>コマンド一覧、現在の割り当て、保存処理を指定して初期化します。</summary>
    Friend Sub New(catalog As List(Of ShortcutCommand), profile As ShortcutProfile, save As Action(Of ShortcutProfile), loadError As String)
        Me.New()
        commands = catalog
        ' Edits are made on the result of profile.Clone(), not on the argument itself.
        working = profile.Clone()
        saveProfile = save
        For Each key In ShortcutProfile.AvailableKeys()
            KeyBox.Items.Add(New KeyChoice(key))
        Next
        ' Selecting the first key raises SelectedIndexChanged before the tree and grid are filled,
        ' so the two refresh calls below update the labels again.
        KeyBox.SelectedIndex = 0
        RefreshCommands()
        RefreshAssignments()
        StatusLabel.Text = If(String.IsNullOrEmpty(loadError),
                              ShortcutText.GetText("Reserved"),
                              ShortcutText.GetText("LoadFailed") & Environment.NewLine & loadError)
    End Sub

    ''' <summary>
    ''' Joins the key code from the combo box with the checked modifier flags. For example, F5 with
    ''' Ctrl checked gives Keys.F5 Or Keys.Control. With no key selected it returns Keys.None,
    ''' whatever boxes are checked.
    ''' </summary>
    Private Function ChosenKey() As Keys
        If KeyBox.SelectedItem Is Nothing Then Return Keys.None
        Return CType(DirectCast(KeyBox.SelectedItem, KeyChoice).Value, Keys) _
            Or If(CtrlBox.Checked, Keys.Control, 0) _
            Or If(ShiftBox.Checked, Keys.Shift, 0) _
            Or If(AltBox.Checked, Keys.Alt, 0)
    End Function

    Private Sub SelectKey(key As Keys)
        ' Each assignment below raises a change event. The flag limits this to the single
        ' UpdateAssignment call at the end.
        updating = True
        For index = 0 To KeyBox.Items.Count - 1
            ' The low 16 bits are the key code without modifiers, so Ctrl+F5 selects F5 and then
            ' sets the Ctrl box. If no item matches, the combo box keeps its previous selection.
            If CInt(DirectCast(KeyBox.Items(index), KeyChoice).Value) = (CInt(key) And &HFFFF) Then
                KeyBox.SelectedIndex = index
            End If
        Next
        CtrlBox.Checked = (CInt(key) And CInt(Keys.Control)) <> 0
        ShiftBox.Checked = (CInt(key) And CInt(Keys.Shift)) <> 0
        AltBox.Checked = (CInt(key) And CInt(Keys.Alt)) <> 0
        updating = False
        UpdateAssignment()
    End Sub

    Private Function CommandName(id As String) As String
        Dim command = commands.FirstOrDefault(Function(c) c.Id = id)
        ' Ids with no matching command, such as ones read from an imported file, are shown as the
        ' raw id.
        Return If(command Is Nothing, id, command.Label)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from the search text. A command matches if its label, id or description
    ''' contains the text, ignoring case. An empty filter shows everything. Groups keep the order in
    ''' which they first appear, and commands are sorted by label inside each group.
    ''' </summary>
    Private Sub RefreshCommands() Handles SearchBox.TextChanged
        ' The selection is remembered by id because clearing the nodes discards it.
        Dim selected = TryCast(CommandTree.SelectedNode?.Tag, ShortcutCommand)?.Id
        Dim filter = SearchBox.Text.Trim()
        CommandTree.BeginUpdate()
        CommandTree.Nodes.Clear()
        For Each group In commands.Where(Function(c)
                                             Return filter.Length = 0 _
                                             OrElse (c.Label & " " & c.Id & " " & c.Description).IndexOf(filter, StringComparison.CurrentCultureIgnoreCase) >= 0
                                         End Function).GroupBy(Function(c) c.Group)
            Dim node = CommandTree.Nodes.Add(group.Key)
            For Each command As ShortcutCommand In group.OrderBy(Function(c) c.Label, StringComparer.CurrentCulture)
                Dim item = node.Nodes.Add(command.Label)
                item.Tag = command
                item.ToolTipText = command.Description
                If command.Id = selected Then CommandTree.SelectedNode = item
            Next
        Next
        CommandTree.ExpandAll()
        CommandTree.EndUpdate()
        CommandTree.SelectedNode?.EnsureVisible()
        ' Called again because the previously selected command may now be filtered out.
        UpdateAssignment()
    End Sub

    Private Sub RefreshAssignments()
        updating = True
        AssignmentGrid.Rows.Clear()
        ' Rows are sorted by numeric key value. Plain F5 (116) therefore comes before Ctrl+F5,
        ' which adds the Control flag bit. Each row's Tag holds the key, and later lookups rely on
        ' it.
        For Each entry In working.Bindings.OrderBy(Function(x) CInt(x.Key))
            Dim row = AssignmentGrid.Rows(AssignmentGrid.Rows.Add(New Object() {ShortcutProfile.KeyLabel(entry.Key),
                                                                                CommandName(entry.Value)}))
            row.Tag = entry.Key
        Next
        ' With no row selected, RemoveButton stays disabled until a row is picked.
        AssignmentGrid.ClearSelection()
        updating = False
        RemoveButton.Enabled = False
        UpdateAssignment()
    End Sub

    ''' <summary>
    ''' Shows which command, if any, already uses the chosen key. Assigning is enabled only when a
    ''' command is selected and the key is allowed.
    ''' </summary>
    Private Sub UpdateAssignment() Handles CommandTree.AfterSelect, KeyBox.SelectedIndexChanged, CtrlBox.CheckedChanged, ShiftBox.CheckedChanged, AltBox.CheckedChanged
        If updating Then Return
        Dim key = ChosenKey()
        Dim commandId As String = Nothing
        CurrentLabel.Text = If(working.Bindings.TryGetValue(key, commandId),
                               String.Format(ShortcutText.GetText("AssignedTo"), CommandName(commandId)),
                               ShortcutText.GetText("Unassigned"))
        Dim command = TryCast(CommandTree.SelectedNode?.Tag, ShortcutCommand)
        AssignButton.Enabled = command IsNot Nothing AndAlso ShortcutProfile.IsAllowed(key)
        DescriptionLabel.Text = If(command Is Nothing, ShortcutText.GetText("ChooseCommand"), command.Label & Environment.NewLine & command.Description)
    End Sub

    ''' <summary>
    ''' Loads the clicked row's key into the editors, then selects that key's command in the tree.
    ''' If the filter hides the command, the tree selection stays as it was.
    ''' </summary>
    Private Sub AssignmentSelected() Handles AssignmentGrid.SelectionChanged
        If updating OrElse AssignmentGrid.SelectedRows.Count = 0 Then Return
        Dim key = CType(AssignmentGrid.SelectedRows(0).Tag, Keys)
        SelectKey(key)
        Dim commandId = working.Bindings(key)
        For Each group As TreeNode In CommandTree.Nodes
            For Each node As TreeNode In group.Nodes
                If DirectCast(node.Tag, ShortcutCommand).Id = commandId Then CommandTree.SelectedNode = node
            Next
        Next
        RemoveButton.Enabled = True
    End Sub

    Private Sub AssignKey() Handles AssignButton.Click
        ' Ends any capture in progress before the binding changes.
        StopCapture()
        Dim command = TryCast(CommandTree.SelectedNode?.Tag, ShortcutCommand)
        Dim key = ChosenKey()
        If command Is Nothing OrElse Not ShortcutProfile.IsAllowed(key) Then Return
        Dim current As String = Nothing
        ' A confirmation is asked only when the key belongs to another command. Re-assigning the
        ' same command passes silently.
        If working.Bindings.TryGetValue(key, current) AndAlso current <> command.Id Then
            Dim message = String.Format(ShortcutText.GetText("Conflict"), ShortcutProfile.KeyLabel(key), CommandName(current), command.Label)
            If MessageBox.Show(Me, message, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If
        ' The indexer replaces any earlier binding for this key, so each key maps to at most one
        ' command.
        working.Bindings(key) = command.Id
        RefreshAssignments()
        StatusLabel.Text = String.Format(ShortcutText.GetText("Assigned"), ShortcutProfile.KeyLabel(key), command.Label)
    End Sub

    Private Sub RemoveKey() Handles RemoveButton.Click
        If AssignmentGrid.SelectedRows.Count = 0 Then Return
        working.Bindings.Remove(CType(AssignmentGrid.SelectedRows(0).Tag, Keys))
        RefreshAssignments()
        StatusLabel.Text = ShortcutText.GetText("Removed")
    End Sub

    Private Sub RestoreDefaults() Handles ResetButton.Click
        If MessageBox.Show(Me, ShortcutText.GetText("ResetConfirm"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' The whole working profile is replaced. Nothing changes until the user answers Yes.
            working = ShortcutProfile.Defaults()
            RefreshAssignments()
        End If
    End Sub

    Private Sub ImportProfile() Handles ImportButton.Click
        Using dialog As New OpenFileDialog With {.Filter = ShortcutText.GetText("FileFilter"), .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The file is read before the confirmation, so a file that fails to read goes to
                ' ShowError and never replaces the working profile.
                Dim profile = ShortcutProfile.ReadFile(dialog.FileName, commands)
                If MessageBox.Show(Me, ShortcutText.GetText("ImportConfirm"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
                working = profile
                RefreshAssignments()
                StatusLabel.Text = ShortcutText.GetText("Imported")
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Using
    End Sub

    Private Sub ExportProfile() Handles ExportButton.Click
        Using dialog As New SaveFileDialog With {.Filter = ShortcutText.GetText("FileFilter"),
                                                 .DefaultExt = "json",
                                                 .FileName = "CyneVia-shortcuts.json",
                                                 .AddExtension = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Writes the current working profile, including edits not yet saved through OK.
                working.Save(dialog.FileName)
                StatusLabel.Text = ShortcutText.GetText("Exported")
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Using
    End Sub

    Private Sub SaveAndClose() Handles OKButton.Click
        Try
            ' The callback receives a separate clone. If the callback throws, the form stays open
            ' and the edits are kept.
            saveProfile?.Invoke(working.Clone())
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub ShowError(ex As Exception)
        MessageBox.Show(Me, ex.Message, ShortcutText.GetText("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub CaptureKey() Handles CaptureButton.Click
        ' Calling StopCapture first keeps the filter from being registered twice when Capture is
        ' clicked again.
        StopCapture()
        capturing = True
        StatusLabel.Text = ShortcutText.GetText("CapturePrompt")
        Application.AddMessageFilter(Me)
    End Sub

    Private Sub StopCapture()
        capturing = False
        Application.RemoveMessageFilter(Me)
    End Sub

    ''' <summary>
    ''' The filter sees messages for every window on the thread. It acts only while capturing and
    ''' while this form is active or holds focus. Returning True swallows the message, so a captured
    ''' key never reaches the focused control.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If Not capturing OrElse Not Enabled OrElse (Form.ActiveForm IsNot Nothing AndAlso Form.ActiveForm IsNot Me) OrElse
           (Form.ActiveForm Is Nothing AndAlso Not ContainsFocus) Then Return False
        If m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_SYSKEYDOWN AndAlso m.Msg <> WM_XBUTTONDOWN Then Return False
        Dim target = Control.FromHandle(m.HWnd)
        If target Is Nothing Then target = Control.FromChildHandle(m.HWnd)
        ' Messages aimed at controls on other forms pass through untouched.
        If target Is Nothing OrElse target.FindForm() IsNot Me Then Return False
        ' For the extended mouse button, the high word of wParam tells the two buttons apart: 1
        ' means XButton1, otherwise XButton2. For key messages, wParam is the virtual key code,
        ' which matches the Keys values.
        Dim code = If(m.Msg = WM_XBUTTONDOWN,
                      If(((m.WParam.ToInt64() >> 16) And &HFFFFL) = 1L, CInt(Keys.XButton1), CInt(Keys.XButton2)),
                      m.WParam.ToInt32())
        ' Adds the Ctrl, Shift and Alt state held at that moment, so pressing Ctrl and then S
        ' yields Ctrl+S.
        Dim key = CType(code, Keys) Or Control.ModifierKeys
        Select Case key And Keys.KeyCode
            Case Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                ' A modifier pressed alone is swallowed and capture goes on, waiting for the real
                ' key.
                Return True
            Case Keys.Escape
                StopCapture()
                StatusLabel.Text = ShortcutText.GetText("Hint")
            Case Else
                If ShortcutProfile.IsAllowed(key) Then
                    SelectKey(key)
                    StopCapture()
                    StatusLabel.Text = ShortcutProfile.KeyLabel(key)
                Else
                    ' A key that is not allowed is swallowed, but capture stays active so another
                    ' key can be tried.
                    StatusLabel.Text = ShortcutText.GetText("Reserved")
                End If
        End Select
        Return True
    End Function

    Protected Overrides Sub OnDeactivate(e As EventArgs)
        ' Leaving the form removes the filter, so keys pressed in other windows are not captured.
        StopCapture()
        MyBase.OnDeactivate(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Removes the filter so it does not outlive the closed form.
        StopCapture()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Combo box item that shows a key through ShortcutProfile.KeyLabel and keeps the raw Keys
    ''' value for comparisons.
    ''' </summary>
    Private Class KeyChoice
        Public ReadOnly Value As Keys

        Public Sub New(key As Keys)
            Value = key
        End Sub

        Public Overrides Function ToString() As String
            Return ShortcutProfile.KeyLabel(Value)
        End Function
    End Class
End Class
