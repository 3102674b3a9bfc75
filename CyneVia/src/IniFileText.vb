Imports System.IO
Imports System.Text

''' <summary>
''' The ini file (sections, key=value lines) read and written directly, where Windows' kernel32 profile functions
''' that cIniFile calls are not there. Keys and sections compare case-insensitively as in Windows.
''' </summary>
Friend Class IniFileText

    ''' <summary>Off Windows the system's text is UTF-8; written without a byte order mark, as CsIniCreate writes the file.</summary>
    Private Shared ReadOnly TextEncoding As Encoding = New UTF8Encoding(False)

    Friend Shared ReadOnly Property IsWindows As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>The value of the key, or Nothing when the file, the section or the key is missing.</summary>
    Friend Shared Function Read(section As String, key As String, fileName As String) As String
        If Not File.Exists(fileName) Then Return Nothing
        Dim current As String = Nothing
        For Each line In File.ReadAllLines(fileName, TextEncoding)
            Dim text = line.Trim()
            If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                current = text.Substring(1, text.Length - 2).Trim()
            ElseIf current IsNot Nothing AndAlso String.Equals(current, section, StringComparison.OrdinalIgnoreCase) Then
                Dim equals = text.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(text.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return text.Substring(equals + 1).Trim()
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>As GetPrivateProfileString: a missing or empty value gives the default.</summary>
    Friend Shared Function ReadString(section As String, key As String, fileName As String, defaultValue As String) As String
        Dim value = Read(section, key, fileName)
        Return If(String.IsNullOrEmpty(value), defaultValue, value)
    End Function

    ''' <summary>As GetPrivateProfileInt: a missing key gives the default, otherwise the leading integer of the value (0 if none).</summary>
    Friend Shared Function ReadInt(section As String, key As String, fileName As String, defaultValue As Integer) As Integer
        Dim value = Read(section, key, fileName)
        If value Is Nothing Then Return defaultValue
        Dim length = 0
        Do While length < value.Length AndAlso (Char.IsDigit(value(length)) OrElse (length = 0 AndAlso value(0) = "-"c))
            length += 1
        Loop
        Dim result As Integer
        Return If(Integer.TryParse(value.Substring(0, length), result), result, 0)
    End Function

    ''' <summary>As WritePrivateProfileString: sets the key (adding the section or the key when missing), other lines stay.</summary>
    Friend Shared Function Write(section As String, key As String, value As String, fileName As String) As Boolean
        Try
            Dim lines As New List(Of String)(If(File.Exists(fileName), File.ReadAllLines(fileName, TextEncoding), New String() {}))
            Dim inSection = False
            Dim sectionEnd = -1
            For index = 0 To lines.Count - 1
                Dim text = lines(index).Trim()
                If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                    If inSection Then Exit For
                    inSection = String.Equals(text.Substring(1, text.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                    If inSection Then sectionEnd = index + 1
                ElseIf inSection Then
                    Dim equals = text.IndexOf("="c)
                    If equals > 0 AndAlso String.Equals(text.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        lines(index) = key & "=" & value
                        File.WriteAllLines(fileName, lines, TextEncoding)
                        Return True
                    End If
                    If text.Length > 0 Then sectionEnd = index + 1
                End If
            Next
            If sectionEnd < 0 Then
                lines.Add("[" & section & "]")
                sectionEnd = lines.Count
            End If
            lines.Insert(sectionEnd, key & "=" & value)
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(fileName))
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            File.WriteAllLines(fileName, lines, TextEncoding)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
    End Function

End Class
