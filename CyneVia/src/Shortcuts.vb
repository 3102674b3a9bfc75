Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Resources
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.Xml.Linq

''' <summary>
''' Provides localized shortcut-related texts.
''' </summary>
Friend NotInheritable Class ShortcutText
	Private Shared ReadOnly Manager As New ResourceManager("CyneVia.ShortcutStrings", GetType(ShortcutText).Assembly)

	''' <summary>
	''' Gets the localized text for the specified key.
	''' </summary>
	Public Shared Function GetText(key As String) As String
		' A missing resource entry falls back to the key itself, so untranslated text shows its
		' key.
		Return If(Manager.GetString(key, CultureInfo.CurrentUICulture), key)
	End Function ' GetText()
End Class
''' <summary>
''' Represents one user-assignable command selected from the embedded resource.
''' </summary>
Friend Class ShortcutCommand
	''' <summary>
	''' Gets or sets the unchanged menu identifier.
	''' </summary>
	Public Property Id As String
	''' <summary>
	''' Gets or sets the localized command group.
	''' </summary>
	Public Property Group As String
	''' <summary>
	''' Gets or sets the localized substantive command name.
	''' </summary>
	Public Property Label As String
	''' <summary>
	''' Gets or sets the localized description.
	''' </summary>
	Public Property Description As String
End Class
''' <summary>
''' Creates the approved command catalog from the embedded shortcut resource.
''' </summary>
Friend NotInheritable Class ShortcutCatalog
	''' <summary>
	''' Creates the read-only command catalog.
	''' </summary>
	Public Shared Function Create() As List(Of ShortcutCommand)
		Dim result As New List(Of ShortcutCommand)
		Using stream = GetType(ShortcutCatalog).Assembly.GetManifestResourceStream("CyneVia.ShortcutCommands.xml")
			For Each element In XDocument.Load(stream).Root.Elements("Command")
				Dim id = CStr(element.Attribute("Id"))
				Dim rawLabel = CStr(element.Attribute("Label"))
				' Without a Label attribute the text comes from the string table by ID; otherwise
				' the attribute is a resource key.
				Dim label = If(rawLabel Is Nothing, RalveLin.UserInterface.StringTable.GetString(id, RalveLin.UserInterface.StringTable.Category.Text), ShortcutText.GetText(rawLabel))
				Dim description = RalveLin.UserInterface.StringTable.GetString(id, RalveLin.UserInterface.StringTable.Category.Description)
				' A string table result equal to the ID is treated as no description.
				If description = id Then description = ""
				Dim family = CStr(element.Attribute("Family"))
				If family IsNot Nothing Then label = ShortcutText.GetText("Family." & family) & ": " & label

				' Localized text must not carry accelerator markers such as & (e.g. Help search).
				result.Add(New ShortcutCommand With {
					.Id = id,
					.Group = ShortcutText.GetText("Group." & CStr(element.Attribute("Group"))),
					.Label = label.Replace("&", ""),
					.Description = description})
			Next
		End Using

		' IDs are compared ordinally; a duplicate aborts the whole catalog rather than keeping
		' either entry.
		If result.Select(Function(command) command.Id).Distinct(StringComparer.Ordinal).Count() <> result.Count Then
			Throw New InvalidDataException("Duplicate shortcut command ID.")
		End If
		Return result
	End Function ' Create()
End Class
''' <summary>
''' Represents the stored shortcut settings file.
''' </summary>
Friend Class ShortcutBindingFile
	''' <summary>
	''' Gets or sets the file format identifier.
	''' </summary>
	Public Property Format As String = "CyneVia.Shortcuts"
	''' <summary>
	''' Gets or sets the schema version.
	''' </summary>
	Public Property Version As Integer = 1
	''' <summary>
	''' Gets or sets the user-selected keyboard shortcuts.
	''' </summary>
	Public Property Bindings As New List(Of ShortcutBinding)
End Class
''' <summary>
''' Stores one user-selected keyboard shortcut.
''' </summary>
Friend Class ShortcutBinding
	''' <summary>
	''' Gets or sets the packed shortcut key value.
	''' </summary>
	Public Property Key As Integer
	''' <summary>
	''' Gets or sets the selected menu identifier.
	''' </summary>
	Public Property Command As String
End Class
''' <summary>
''' Validates and serializes keyboard shortcut settings.
''' </summary>
Partial Friend Class ShortcutProfile
	''' <summary>
	''' Gets the validated keyboard shortcuts.
	''' </summary>
	Public ReadOnly Bindings As New Dictionary(Of Keys, String)()
	Private Shared ReadOnly BaseKeys As New HashSet(Of Keys)(AvailableKeys())

	''' <summary>
	''' Creates a detached copy of the profile.
	''' </summary>
	Public Function Clone() As ShortcutProfile
		' The copy owns a new dictionary, so adding or removing bindings on it leaves this profile
		' unchanged.
		Dim result As New ShortcutProfile()
		For Each pair In Bindings
			result.Bindings.Add(pair.Key, pair.Value)
		Next
		Return result
	End Function ' Clone()
	''' <summary>
	''' Returns the built-in profile.
	''' </summary>
	Public Shared Function Defaults() As ShortcutProfile
		Dim result As New ShortcutProfile()
		result.Bindings.Add(Keys.Control Or Keys.N, "MenuId.File.New")
		result.Bindings.Add(Keys.Control Or Keys.O, "MenuId.File.Open")
		result.Bindings.Add(Keys.Control Or Keys.S, "MenuId.File.Save")
		result.Bindings.Add(Keys.Control Or Keys.Shift Or Keys.S, "MenuId.File.Save.As")
		result.Bindings.Add(Keys.Control Or Keys.P, "MenuId.File.Print")
		result.Bindings.Add(Keys.Control Or Keys.Z, "MenuId.Edit.Undo")
		result.Bindings.Add(Keys.Control Or Keys.Y, "MenuId.Edit.Redo")
		' Several keys may share one command, as Ctrl+Y and Ctrl+Shift+Z do here; only keys must
		' be unique.
		result.Bindings.Add(Keys.Control Or Keys.Shift Or Keys.Z, "MenuId.Edit.Redo")
		result.Bindings.Add(Keys.Control Or Keys.C, "MenuId.Edit.Copy")
		result.Bindings.Add(Keys.Control Or Keys.X, "MenuId.Edit.Cut")
		result.Bindings.Add(Keys.Control Or Keys.V, "MenuId.Edit.Paste")
		result.Bindings.Add(Keys.Control Or Keys.A, "MenuId.Edit.SelectAll")
		result.Bindings.Add(Keys.Delete, "MenuId.Object.Delete")
		result.Bindings.Add(Keys.F1, "Shortcut.Help")
		Return result
	End Function ' Defaults()
	''' <summary>
	''' Determines whether a key combination can be assigned as a shortcut.
	''' </summary>
	Public Shared Function IsAllowed(key As Keys) As Boolean
		' Any bit besides the key code, Ctrl, Shift and Alt rejects the key, and the key code
		' itself must be in BaseKeys.
		If (CInt(key) And Not CInt(Keys.KeyCode Or Keys.Control Or Keys.Shift Or Keys.Alt)) <> 0 OrElse Not BaseKeys.Contains(key And Keys.KeyCode) Then Return False

		' Alt+F4 belongs to the operating system close command.
		Return (CInt(key) And CInt(Keys.KeyCode)) <> CInt(Keys.F4) OrElse (CInt(key) And CInt(Keys.Alt)) = 0
	End Function
	''' <summary>
	''' Formats the shortcut label shown in the catalog.
	''' </summary>
	Public Shared Function KeyLabel(key As Keys) As String

		' Modifiers always appear as Ctrl, Shift, Alt in that order, e.g. Control Or Shift Or S
		' gives "Ctrl+Shift+S".
		Dim modifierLabel =
			If((CInt(key) And CInt(Keys.Control)) <> 0, "Ctrl+", "") &
			If((CInt(key) And CInt(Keys.Shift)) <> 0, "Shift+", "") &
			If((CInt(key) And CInt(Keys.Alt)) <> 0, "Alt+", "")
		Dim baseKey As Keys = key And Keys.KeyCode
		Dim baseLabel = baseKey.ToString()
		' Digit keys show as the digit, e.g. Keys.D5 gives "5" instead of "D5".
		If CInt(baseKey) >= CInt(Keys.D0) AndAlso CInt(baseKey) <= CInt(Keys.D9) Then baseLabel = (CInt(baseKey) - CInt(Keys.D0)).ToString(CultureInfo.InvariantCulture)
		' Keys.PageUp shares its value with Keys.Prior, so ToString may give either name; these
		' lines fix the label.
		If baseKey = Keys.PageUp Then baseLabel = "PageUp"
		If baseKey = Keys.PageDown Then baseLabel = "PageDown"
		Return modifierLabel & baseLabel
	End Function
	''' <summary>
	''' Serializes this profile as JSON.
	''' </summary>
	Public Function Serialize() As String
		' Sorting by numeric key value makes the same profile always serialize to identical text.
		Dim file As New ShortcutBindingFile With {
			.Bindings = (From pair In Bindings
						Order By CInt(pair.Key)
						Select New ShortcutBinding With {.Key = CInt(pair.Key), .Command = pair.Value}).ToList()}
		Return JsonSerializer.Serialize(file, New JsonSerializerOptions With {.WriteIndented = True})
	End Function ' Serialize()
	''' <summary>
	''' Parses and validates shortcut settings.
	''' </summary>
	Public Shared Function Parse(json As String, commands As IEnumerable(Of ShortcutCommand)) As ShortcutProfile
		' 1048576 characters is 1 MiB; null or larger input is rejected before any parsing.
		If json Is Nothing OrElse json.Length > 1048576 Then Throw New InvalidDataException(ShortcutText.GetText("InvalidFile"))

		Using document As JsonDocument = JsonDocument.Parse(json)
			Dim value As JsonElement
			' Checking these names first matters because deserializing fills a missing Format or
			' Version with the class defaults, which would pass the checks below.
			If document.RootElement.ValueKind <> JsonValueKind.Object OrElse
				Not document.RootElement.TryGetProperty("Format", value) OrElse
				Not document.RootElement.TryGetProperty("Version", value) OrElse
				Not document.RootElement.TryGetProperty("Bindings", value) Then Throw New InvalidDataException(ShortcutText.GetText("InvalidFile"))
		End Using
		Dim file = JsonSerializer.Deserialize(Of ShortcutBindingFile)(json)
		' Format and Version must equal what Serialize writes; more than 1024 bindings is
		' rejected.
		If file Is Nothing OrElse file.Format <> "CyneVia.Shortcuts" OrElse file.Version <> 1 OrElse file.Bindings Is Nothing OrElse file.Bindings.Count > 1024 Then
			Throw New InvalidDataException(ShortcutText.GetText("InvalidFile"))
		End If

		Dim commandIds = New HashSet(Of String)(commands.Select(Function(command) command.Id), StringComparer.Ordinal)
		Dim result As New ShortcutProfile()
		For Each binding As ShortcutBinding In file.Bindings
			' One bad entry rejects the whole file; a disallowed key, an unknown command ID or a
			' repeated key is never skipped.
			If binding Is Nothing OrElse Not IsAllowed(CType(binding.Key, Keys)) OrElse
				String.IsNullOrEmpty(binding.Command) OrElse Not commandIds.Contains(binding.Command) OrElse
				result.Bindings.ContainsKey(CType(binding.Key, Keys)) Then Throw New InvalidDataException(ShortcutText.GetText("InvalidFile"))
			result.Bindings.Add(CType(binding.Key, Keys), binding.Command)
		Next
		Return result
	End Function ' Parse()
	''' <summary>
	''' Reads and validates a shortcut settings file.
	''' </summary>
	Public Shared Function ReadFile(path As String, commands As IEnumerable(Of ShortcutCommand)) As ShortcutProfile
		' The size is checked in bytes before reading; Parse applies the same limit again in
		' characters.
		If New FileInfo(path).Length > 1048576 Then Throw New InvalidDataException(ShortcutText.GetText("InvalidFile"))
		Return Parse(File.ReadAllText(path), commands)
	End Function ' ReadFile()
	''' <summary>
	''' Saves this profile safely.
	''' </summary>
	Public Sub Save(path As String)
		Dim fullPath = IO.Path.GetFullPath(path)
		Directory.CreateDirectory(IO.Path.GetDirectoryName(fullPath))

		' The temporary file sits beside the target, so a failed write leaves the existing
		' settings file untouched.
		Dim temporaryPath = fullPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
		Try
			File.WriteAllText(temporaryPath, Serialize(), New UTF8Encoding(False))
			If File.Exists(fullPath) Then File.Replace(temporaryPath, fullPath, Nothing) Else File.Move(temporaryPath, fullPath)
		Finally
			' After a successful move the temporary file no longer exists, so this only removes
			' leftovers from a failed write or move.
			If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
		End Try
	End Sub
End Class
