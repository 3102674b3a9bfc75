Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary>
''' The keys that a shortcut may use, in the order the settings form lists them.
''' </summary>
Partial Friend Class ShortcutProfile
	''' <summary>
	''' Returns the assignable key codes without modifiers: letters, digits, function keys, the
	''' editing and navigation keys, and the two extra mouse buttons that the settings form
	''' captures.
	''' </summary>
	Public Shared Function AvailableKeys() As IEnumerable(Of Keys)
		Dim result As New List(Of Keys)
		For code = CInt(Keys.A) To CInt(Keys.Z)
			result.Add(CType(code, Keys))
		Next
		For code = CInt(Keys.D0) To CInt(Keys.D9)
			result.Add(CType(code, Keys))
		Next
		For code = CInt(Keys.F1) To CInt(Keys.F12)
			result.Add(CType(code, Keys))
		Next
		result.AddRange({Keys.Delete, Keys.Insert, Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown,
						 Keys.Space, Keys.Back, Keys.Left, Keys.Up, Keys.Right, Keys.Down,
						 Keys.XButton1, Keys.XButton2})
		Return result
	End Function ' AvailableKeys()
End Class
