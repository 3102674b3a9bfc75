' Reads and writes INI settings through the kernel32 ANSI profile functions on Windows, and passes
' the same arguments to IniFileText on other platforms. Each of the four shared methods checks
' IniFileText.IsWindows first, so the Win32 declarations are only called on Windows.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices

Class cIniFile

#Region "Win32接続"

    ' ini設定読込用関数
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ' ini設定書込用関数
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    ' ini設定読込用関数
    Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Int32, ByVal lpFileName As String) As Int32

#End Region

#Region "ini設定"

    ' iniファイルから設定を読み込む
    Public Shared Function GetINIString(ByVal Section As String, ByVal Key As String, ByVal iniName As String, Optional ByVal strRetFalse As String = "") As String

        If Not IniFileText.IsWindows Then Return IniFileText.ReadString(Section, Key, iniName, strRetFalse)
        Dim buff As String
        Dim l As Int32
        ' Buffer of 255 ANSI characters: longer values come back truncated.
        buff = New String(" ", 255)
        ' The API returns the number of characters copied into buff, not counting the terminating
        ' null; with an empty default, a missing key gives 0.
        l = GetPrivateProfileString(Section, Key, "", buff, 255, iniName)
        ' Keeps only the copied characters and drops the unused space padding, so a returned "abc"
        ' becomes "abc", not "abc" plus 252 spaces.
        GetINIString = Left(buff, l)
        ' InStr gives 0 when there is no null character, and that 0 makes the If below false, so
        ' the string is left unchanged.
        l = InStr(GetINIString, Chr(0))
        If l Then GetINIString = Left(GetINIString, l - 1)
        ' A missing key and an empty value both return strRetFalse.
        If GetINIString = "" Then
            GetINIString = strRetFalse
        End If

    End Function

    ' iniファイルに設定を書き込む
    Friend Shared Function SetINIString(ByVal Section As String, ByVal Key As String, ByVal str As String, ByVal iniName As String) As Boolean

        If Not IniFileText.IsWindows Then Return IniFileText.Write(Section, Key, str, iniName)
        ' A nonzero API result means the write succeeded.
        SetINIString = CBool(WritePrivateProfileString(Section, Key, str, iniName))

    End Function

    Friend Shared Function GetINIInt(ByVal Section As String, ByVal Key As String, ByVal strPath As String) As Integer

        Dim Def As Integer
        Def = 0
        ' Def is 0 on both paths, so a missing key reads as 0 whether or not the platform is
        ' Windows.
        If Not IniFileText.IsWindows Then Return IniFileText.ReadInt(Section, Key, strPath, Def)
        ' A missing key yields 0.
        GetINIInt = GetPrivateProfileInt(Section, Key, Def, strPath)

    End Function

    ''' <summary>
    ''' The caller's default comes in as a Long and is narrowed to Int32 on both paths.
    ''' </summary>
    Friend Shared Function GetINIInt(ByVal Section As String, ByVal Key As String, ByVal strPath As String, ByVal Def As Long) As Integer

        If Not IniFileText.IsWindows Then Return IniFileText.ReadInt(Section, Key, strPath, CInt(Def))
        ' CInt throws OverflowException when Def is outside the Int32 range.
        GetINIInt = GetPrivateProfileInt(Section, Key, CInt(Def), strPath)

    End Function

#End Region

End Class
