' Tests the keyboard shortcut profile. A key is assigned through the settings form's controls and
' must be saved while the default bindings are kept. The test also checks that a save and read
' round trip keeps every binding, that a file binding one key to two commands is refused, and that
' Alt+F4 is the one key of the pair checked that cannot be assigned.
Imports CyneVia

''' <summary>The keyboard shortcut profile: assigning in the settings window, import/export and conflicting keys.</summary>
Public Class ShortcutTests

    Public Sub New()
        ' Forces TestProfile's temporary folders before any profile is read or saved.
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub A_key_assigned_in_the_settings_window_is_saved_with_the_profile()
        Dim commands = ShortcutCatalog.Create()
        ' The command has no default key, so Ctrl+F6 can only have come from the assignment below.
        Dim command = commands.First(Function(c) Not ShortcutProfile.Defaults().Bindings.ContainsValue(c.Id))
        Dim saved As ShortcutProfile = Nothing
        UiThread.Run(
            Sub()
                Using form As New ShortcutSettingsForm(commands, ShortcutProfile.Defaults(), Sub(profile) saved = profile, Nothing)
                    form.Show()
                    form.CommandTree.SelectedNode = form.CommandTree.Nodes.Cast(Of TreeNode)().SelectMany(Function(group) group.Nodes.Cast(Of TreeNode)()).
                        First(Function(node) DirectCast(node.Tag, ShortcutCommand).Id = command.Id)
                    ' The F6 entry is found by its text in the key list.
                    form.KeyBox.SelectedIndex = form.KeyBox.Items.Cast(Of Object)().ToList().FindIndex(Function(item) item.ToString() = "F6")
                    form.CtrlBox.Checked = True
                    form.AssignButton.PerformClick()
                    form.OKButton.PerformClick()
                End Using
            End Sub)
        Assert.NotNull(saved)
        Assert.Equal(command.Id, saved.Bindings(Keys.Control Or Keys.F6))
        ' Assigning a new key must leave the defaults in place, such as Ctrl+N for File.New.
        Assert.Equal("MenuId.File.New", saved.Bindings(Keys.Control Or Keys.N))
    End Sub

    <Fact>
    Public Sub An_exported_profile_is_imported_with_the_same_bindings()
        Dim commands = ShortcutCatalog.Create()
        Dim profile = ShortcutProfile.Defaults()
        profile.Bindings(Keys.Alt Or Keys.L) = commands.Last().Id
        Dim file = Path.Combine(TestProfile.NewFolder(), "shortcuts.json")
        profile.Save(file)
        Dim imported = ShortcutProfile.ReadFile(file, commands)
        ' Both binding sets are sorted by key, so entry order does not affect the comparison.
        Assert.Equal(profile.Bindings.OrderBy(Function(p) p.Key), imported.Bindings.OrderBy(Function(p) p.Key))
    End Sub

    <Fact>
    Public Sub An_imported_file_that_gives_one_key_two_commands_is_refused()
        Dim commands = ShortcutCatalog.Create()
        Dim key = CInt(Keys.Control Or Keys.N)
        ' Both bindings use the same key value, here Ctrl+N, with the first two commands of the
        ' catalogue.
        Dim json = "{""Format"":""CyneVia.Shortcuts"",""Version"":1,""Bindings"":[{""Key"":" & key & ",""Command"":""" & commands(0).Id & """},{""Key"":" & key & ",""Command"":""" & commands(1).Id & """}]}"
        Assert.Throws(Of InvalidDataException)(Function() ShortcutProfile.Parse(json, commands))
    End Sub

    <Fact>
    Public Sub Alt_F4_can_not_be_assigned()
        Assert.False(ShortcutProfile.IsAllowed(Keys.Alt Or Keys.F4))
        Assert.True(ShortcutProfile.IsAllowed(Keys.Control Or Keys.F4))
    End Sub

End Class
